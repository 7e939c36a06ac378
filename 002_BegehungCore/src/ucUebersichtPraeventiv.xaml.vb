' Code-behind for a control that exposes a string AbschnittID dependency property for callers or
' bindings to set; its Loaded handler does nothing.
Imports System.Windows

Partial Public Class ucUebersichtPraeventiv

    Private m_ViewModel As UebersichtPraeventivViewModel

    ''' <summary>
    ''' The default metadata is an empty string, so AbschnittID reads "" until it is set.
    ''' </summary>
    Public Shared ReadOnly AbschnittIDProperty As DependencyProperty = DependencyProperty.Register("AbschnittID", GetType(String), GetType(ucUebersichtPraeventiv), New PropertyMetadata(""))

    Public Property AbschnittID As String
        Get
            Return CStr(GetValue(AbschnittIDProperty))
        End Get
        Set(ByVal value As String)
            SetValue(AbschnittIDProperty, value)
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ucUebersichtPraeventiv_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub

End Class
