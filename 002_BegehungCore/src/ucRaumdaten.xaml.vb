' Code-behind for a user control that exposes RaumID (Integer, default 0) and AbschnittID (String,
' default empty) as dependency properties, so XAML can bind or set them. The constructor only
' loads the XAML, and the Loaded handler does nothing.
Imports System.Windows

Public Class ucRaumdaten
#Region "Properties"

    Public Shared ReadOnly RaumIDProperty As DependencyProperty = DependencyProperty.Register("RaumID", GetType(Integer), GetType(ucRaumdaten), New PropertyMetadata(0I))
    Private m_ViewModel As RaumdatenViewModel

    Public Property RaumID As Integer
        Get
            ' GetValue returns Object, which is converted to Integer on return.
            Return GetValue(RaumIDProperty)
        End Get
        Set(value As Integer)
            SetValue(RaumIDProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AbschnittIDProperty As DependencyProperty = DependencyProperty.Register("AbschnittID", GetType(String), GetType(ucRaumdaten), New PropertyMetadata(""))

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

    Private Sub ucRaumdaten_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub

#End Region

End Class
