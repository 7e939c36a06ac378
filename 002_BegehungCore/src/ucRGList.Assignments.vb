''' <summary>
''' The round's assignments (RGAssignments: objects/properties or equipment of the list type) from
''' the round list's context menu.
''' </summary>
Partial Public Class ucRGList
    Private Sub AddAssignmentsMenu(sender As Object, e As EventArgs) Handles Me.Load
        Dim item As New ToolStripMenuItem("Zuordnungen bearbeiten...")
        AddHandler item.Click, Sub()
                                   If dgRGList.SelectedRows.Count = 0 Then Return
                                   Dim rgId As Guid = CType(dgRGList.SelectedRows(0).DataBoundItem, DataRowView)("RG_ID")
                                   Call New RGAssignments(_dataSource, CType(cmbListType.SelectedValue, ListTypes), cmbListType.SelectedItem("Name").ToString(), rgId).ShowDialog()
                                   LoadRGList()
                               End Sub
        cmnuRG.Items.Add(item)
    End Sub
End Class
