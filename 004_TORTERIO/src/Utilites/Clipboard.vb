' Static wrappers that forward plain-text set, get and check calls unchanged to the Windows Forms
' clipboard.
Namespace Utilites
Public Class Clipboard

    Shared Sub SetText(Text As String)
        System.Windows.Forms.Clipboard.SetText(Text)
    End Sub

    Shared Function GetText() As String
        Return System.Windows.Forms.Clipboard.GetText()
    End Function

    Shared Function ContainsText() As Boolean
        Return System.Windows.Forms.Clipboard.ContainsText()
    End Function

End Class
End Namespace
