' Code-behind for a user control that exposes AbschnittID as a String dependency property, empty
' by default, so XAML can bind it. The constructor only loads the XAML.
Imports System.Windows
Imports System.Windows.Threading

Public Class ucTaetigkeiten
#Region "Properties"
    Private m_ViewModel As TaetigkeitenViewModel

    ''' <summary>
    ''' The property is registered against ucTaetigkeiten, so it is separate from the AbschnittID of
    ''' ucRaumdaten.
    ''' </summary>
    Public Shared ReadOnly AbschnittIDProperty As DependencyProperty = DependencyProperty.Register("AbschnittID", GetType(String), GetType(ucTaetigkeiten), New PropertyMetadata(""))
    Public Property AbschnittID As String
        Get
            Return GetValue(AbschnittIDProperty)
        End Get
        Set(value As String)
            SetValue(AbschnittIDProperty, value)
        End Set
    End Property
#End Region

#Region "Construction"

    Public Sub New()

        InitializeComponent()
    End Sub

#End Region

#Region "Private Methods"

    Private Sub ucTaetigkeiten_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub


#End Region

End Class
