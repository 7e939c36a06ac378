' Code-behind for a WPF control that exposes a bindable AbschnittID string and turns the
' checkboxes sharing one panel into a single-choice group.
Imports System.Windows
Imports System.Windows.Controls
Public Class ucElementBewertung
    Dim m_ViewModel As ElementBewertungViewModel

    ''' <summary>
    ''' Dependency property so XAML can bind it; when it is unset, it reads as an empty string.
    ''' </summary>
    Public Shared ReadOnly AbschnittIDProperty As DependencyProperty = DependencyProperty.Register("AbschnittID", GetType(String), GetType(ucElementBewertung), New PropertyMetadata(""))
    Public Property AbschnittID As String
        Get
            Return GetValue(AbschnittIDProperty)
        End Get
        Set(value As String)
            SetValue(AbschnittIDProperty, value)
        End Set
    End Property
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    Private Sub ucBewertung_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub CheckBox_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf sender Is CheckBox Then
            Dim cb As CheckBox = CType(sender, CheckBox)
            If cb.IsChecked Then
                ' Relies on the clicked checkbox sitting directly in a Panel; any other parent
                ' makes the cast fail.
                For Each child As Object In CType(cb.Parent, Panel).Children
                    If TypeOf child Is CheckBox Then
                        If cb Is child Then Continue For
                        CType(child, CheckBox).IsChecked = False
                    End If
                Next
            Else
                ' Un-checking is refused: clicking the selected box, or one whose IsChecked is
                ' null, leaves it checked.
                cb.IsChecked = True
            End If
        End If
    End Sub
End Class
