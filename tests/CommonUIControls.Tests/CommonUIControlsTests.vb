Imports TORTERIO.RKVView.CommonUIControls
Imports TORTERIO.RKVView.CommonUIControls.Tools
Imports MiniExcelLibs
Imports Xunit

Public Class CommonUIControlsTests

    Private Const Schema As String = "CREATE TABLE T_ORT (ID INT NOT NULL PRIMARY KEY, ORT NVARCHAR(50) NOT NULL, PLZ INT NULL);" &
                                     "INSERT INTO T_ORT (ID, ORT, PLZ) VALUES (1, 'Linz', 4020), (2, 'Wels', 4600), (3, 'Steyr', 4400)"

    Private Shared Function Names(ds As TORTERIO.XMLStructure.TORTERIODataSource) As String
        Return String.Join(",", ds.RunQuery("SELECT ORT FROM T_ORT ORDER BY ID").Rows.Cast(Of DataRow).Select(Function(r) r("ORT").ToString()))
    End Function

    Private Shared Sub ClickDelete(dg As DataGridView, row As Integer)
        Dim m = GetType(DataGridView).GetMethod("OnCellContentClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        m.Invoke(dg, {New DataGridViewCellEventArgs(dg.Columns("delete").Index, row)})
    End Sub

    ''' <summary>C1: the editable grid shows the table; an edit, a new row and a deleted row are saved together.</summary>
    <Fact>
    Public Sub C1_GenericDataGridView_SavesEditInsertDeleteInOneTransaction()
        Dim ds = TestDatabase.Create("ui_c1", Schema)
        Using f As New GenericDataGridView(ds, "T_ORT", True, {"ID"})
            f.Show()
            Application.DoEvents()
            Dim dg = f.Datagrid
            Assert.Equal(3, dg.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
            Dim view = CType(dg.DataSource, DataView)
            view(0)("ORT") = "Linz-Urfahr" : view(0).EndEdit()
            ' a new row typed into the grid's new-row line, each cell committed as by Enter, the row left for another
            dg.CurrentCell = dg.Rows(dg.NewRowIndex).Cells("ID")
            dg.BeginEdit(True) : dg.EditingControl.Text = "4" : dg.EndEdit()
            dg.CurrentCell = dg.Rows(3).Cells("ORT")
            dg.BeginEdit(True) : dg.EditingControl.Text = "Enns" : dg.EndEdit()
            dg.CurrentCell = dg.Rows(0).Cells("ORT")
            ClickDelete(dg, 1)
            Assert.True(f.SaveButton.Enabled)
            f.SaveButton.PerformClick()
            Assert.False(f.SaveButton.Enabled)
        End Using
        Assert.Equal("Linz-Urfahr,Steyr,Enns", Names(ds))
    End Sub

    ''' <summary>A save that fails part-way leaves the database and the grid as they were.</summary>
    <Fact>
    Public Sub C1_FailingSaveRollsBack()
        Dim ds = TestDatabase.Create("ui_c1b", Schema)
        Using f As New GenericDataGridView(ds, "T_ORT", True, {"ID"})
            f.Show()
            Application.DoEvents()
            Dim view = CType(f.Datagrid.DataSource, DataView)
            view(0)("ORT") = "Geändert" : view(0).EndEdit()
            Dim nr = view.AddNew()
            nr("ID") = 2 : nr("ORT") = "Doppelt" : nr.EndEdit()
            f.SaveButton.Enabled = True
            Assert.ThrowsAny(Of Exception)(Sub() f.SaveButton.PerformClick())
            Assert.Equal("Linz", view(0)("ORT"))
        End Using
        Assert.Equal("Linz,Wels,Steyr", Names(ds))
    End Sub

    ''' <summary>C2: a registered, styled and filled grid with int, decimal and text columns; its function panel
    ''' (Ctrl+Shift) and ExportDGV export the grid to Excel files that read back, and the panel closes.</summary>
    <Fact>
    Public Sub C2_ServiceProvider_PanelExportsExcelAndCloses()
        Dim ds = TestDatabase.Create("ui_c2", Schema & ";ALTER TABLE T_ORT ADD FLAECHE DECIMAL(9,2) NULL;UPDATE T_ORT SET FLAECHE = ID * 1.25")
        Using f As New Form(), dg As New DataGridView With {.AllowUserToAddRows = False, .Size = New Drawing.Size(400, 300)}
            f.Controls.Add(dg)
            f.Show()
            DataGridViewServiceProvider.Register(dg)
            DataGridViewServiceProvider.StyleDataGrid(dg)
            DataGridViewServiceProvider.Fill(dg, ds.RunQuery("SELECT * FROM T_ORT ORDER BY ID").DefaultView)
            Assert.Equal(3, dg.Rows.Count)
            Assert.Equal(Drawing.Color.Cornsilk, dg.AlternatingRowsDefaultCellStyle.BackColor)

            GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(dg, {New KeyEventArgs(Keys.ShiftKey Or Keys.Control)})
            Dim panel = dg.Controls.OfType(Of ucDGVSPFunc).Single()
            Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "DataGridView.xlsx")
            IO.File.Delete(path)
            Dim errors As New List(Of Exception)
            Dim onLog As TORTERIO.LogHandler.LogEventHandler = Sub(l, a, src, msg, title, ex) If ex IsNot Nothing Then errors.Add(ex)
            AddHandler TORTERIO.LogHandler.Log, onLog
            Using New MessageBoxCloser()
                panel.Controls.OfType(Of Button).Single(Function(b) b.Text = "Excel").PerformClick()
            End Using
            RemoveHandler TORTERIO.LogHandler.Log, onLog
            Assert.Empty(errors)
            Dim rows = MiniExcel.Query(path, useHeaderRow:=True).Cast(Of IDictionary(Of String, Object)).ToList()
            Assert.Equal({"ID", "ORT", "PLZ", "FLAECHE"}, rows(0).Keys.ToArray())
            Assert.Equal("Steyr", rows(2)("ORT"))
            Assert.Equal(4400, CInt(rows(2)("PLZ")))
            Assert.Equal(3.75D, CDec(rows(2)("FLAECHE")))

            path = IO.Path.Combine(IO.Path.GetTempPath(), "Orte.xlsx")
            IO.File.Delete(path)
            AddHandler TORTERIO.LogHandler.Log, onLog
            Using New MessageBoxCloser()
                DataGridViewServiceProvider.ExportDGV(dg, "Orte", "plz;")
            End Using
            RemoveHandler TORTERIO.LogHandler.Log, onLog
            Assert.Empty(errors)
            rows = MiniExcel.Query(path, useHeaderRow:=True).Cast(Of IDictionary(Of String, Object)).ToList()
            Assert.Equal({"ID", "ORT", "FLAECHE"}, rows(0).Keys.ToArray())
            Assert.Equal({2, "Wels", 2.5D}, {CInt(rows(1)("ID")), rows(1)("ORT"), CDec(rows(1)("FLAECHE"))})

            panel.Controls.OfType(Of Button).Single(Function(b) b.Text = "X").PerformClick()
            Assert.Empty(dg.Controls.OfType(Of ucDGVSPFunc))
        End Using
    End Sub

End Class
