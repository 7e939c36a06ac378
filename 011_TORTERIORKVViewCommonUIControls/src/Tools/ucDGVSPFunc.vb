Namespace Tools
    ''' <summary>
    ''' The function panel DataGridViewServiceProvider opens in a grid's corner: export, print, close.
    ''' </summary>
    Public Class ucDGVSPFunc
        Inherits UserControl

        Public Event ExportDGV As EventHandler
        Public Event PrintDGV As EventHandler
        Public Shadows Event Close As EventHandler

        Friend WithEvents btnExport As New Button With {.Text = "Excel", .Location = New Point(2, 2), .Size = New Size(60, 23)}
        Friend WithEvents btnPrint As New Button With {.Text = "Drucken", .Location = New Point(64, 2), .Size = New Size(60, 23)}
        Friend WithEvents btnClose As New Button With {.Text = "X", .Location = New Point(126, 2), .Size = New Size(23, 23)}

        Public Sub New()
            Size = New Size(151, 27)
            BorderStyle = BorderStyle.FixedSingle
            Controls.AddRange({btnExport, btnPrint, btnClose})
        End Sub

        Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
            RaiseEvent ExportDGV(Me, e)
        End Sub

        Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
            RaiseEvent PrintDGV(Me, e)
        End Sub

        Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
            RaiseEvent Close(Me, e)
        End Sub
    End Class
End Namespace
