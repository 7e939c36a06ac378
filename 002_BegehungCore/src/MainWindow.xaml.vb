' Code-behind for a user control whose two data panels start collapsed.
Imports System.Windows

Public Class MainWindow
    Inherits System.Windows.Controls.UserControl

    Private m_ViewModel As MainWindowViewModel

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Nothing in this class makes these panels visible again.
        stpDaten.Visibility = System.Windows.Visibility.Collapsed
        stpWIDaten.Visibility = System.Windows.Visibility.Collapsed

    End Sub

    Private Sub trvRundgänge_SelectedItemChanged_1(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))

    End Sub
End Class
