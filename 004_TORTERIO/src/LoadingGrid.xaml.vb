''' <summary>
''' Shows a caller-supplied status text in the loading grid's message element.
''' </summary>
Public Class LoadingGrid
    Public Sub SetLoadingMsg(msg As String)
        txtLoadingMsg.Text = msg
    End Sub
End Class
