Imports System.Windows.Forms
Imports TORTERIO.BeldeTo
Imports Xunit

''' <summary>FRotateGraphObject previews the rotation of the active block; OK keeps it, Cancel restores.</summary>
Public Class RotateDialogTests

    <Theory>
    <InlineData("cmdOk", 30.0, DialogResult.OK)>
    <InlineData("cmdCancel", 0.0, DialogResult.Cancel)>
    Public Sub Dialog_OkKeepsCancelRestores(button As String, expected As Double, result As DialogResult)
        Dim doc = NewDoc()
        Dim gi = GraphObjectTests.Block(doc, "G1", 100, 50)
        doc.CMDActiveObject = gi
        Using host As New Form(), dlg As New FRotateGraphObject()
            host.Show()
            dlg.Document = doc
            dlg.BoundControl = host
            dlg.Show()
            DirectCast(dlg.Controls.Find("numRot", True)(0), NumericUpDown).Value = 30
            Assert.Equal(30.0, gi.Rotation) ' live preview
            DirectCast(dlg.Controls.Find(button, True)(0), Button).PerformClick()
            Assert.Equal(expected, gi.Rotation)
            Assert.Equal(result, dlg.DialogResult)
        End Using
    End Sub
End Class
