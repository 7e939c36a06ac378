Namespace UIIronTextBox
Public Delegate Sub EventCommandEntered(ByVal sender As Object, ByVal e As CommandEnteredEventArgs)
End Namespace

Namespace UIIronTextBox.IPEWrapper
Public Delegate Sub Response(ByVal text As String)
End Namespace
