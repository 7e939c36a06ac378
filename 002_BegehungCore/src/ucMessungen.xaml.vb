''' <summary>
''' User control exposing an AbschnittID dependency property that defaults to an empty string; the
''' rest of its behavior is defined in its XAML.
''' </summary>
Public Class ucMessungen
    Inherits System.Windows.Controls.UserControl

    Private m_ViewModel As TaetigkeitenViewModel

    ''' <summary>
    ''' The <see cref="AbschnittID" /> Dependency Property.
    ''' </summary>
    Public Shared ReadOnly AbschnittIDProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register(NameOf(AbschnittID),
                                            GetType(String),
                                            GetType(ucMessungen),
                                            New System.Windows.PropertyMetadata(""))

    ''' <summary>
    ''' Reads and writes go through AbschnittIDProperty, so bindings and styles see the same value
    ''' as code.
    ''' </summary>
    Public Property AbschnittID As String
        Get
            Return CStr(GetValue(AbschnittIDProperty))
        End Get
        Set(value As String)
            SetValue(AbschnittIDProperty, value)
        End Set
    End Property

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    Private Sub ucTaetigkeiten_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub
End Class
