Namespace Tools
    Public Class DataGridViewHelpers

        ''' <summary>
        ''' Adds a column of "Löschen" buttons; a click removes that row from the grid (and its bound row).
        ''' </summary>
        Public Shared Sub AddDeleteColumn(dgv As DataGridView)
            dgv.Columns.Add(New DataGridViewButtonColumn With {.Name = "delete", .HeaderText = "", .Text = "Löschen",
                                                                .UseColumnTextForButtonValue = True, .ReadOnly = True})
            AddHandler dgv.CellContentClick, AddressOf OnDeleteClick
        End Sub

        Private Shared Sub OnDeleteClick(sender As Object, e As DataGridViewCellEventArgs)
            Dim dgv As DataGridView = sender
            If e.RowIndex < 0 OrElse dgv.Columns(e.ColumnIndex).Name <> "delete" Then Exit Sub
            If dgv.Rows(e.RowIndex).IsNewRow Then Exit Sub
            Dim drv = TryCast(dgv.Rows(e.RowIndex).DataBoundItem, DataRowView)
            If drv IsNot Nothing Then drv.Delete() Else dgv.Rows.RemoveAt(e.RowIndex)
        End Sub

    End Class
End Namespace
