''' <summary>The round's element tree as a dialog (check elements, OK).</summary>
Public Class ElementTreeWindow
    Private Sub OK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        DialogResult = True
    End Sub
End Class
