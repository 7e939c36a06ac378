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

    ' Each step runs on a timer tick inside the form's own message loop; keys are posted to the focused window as
    ' the windowing system posts typed keys, so the loop hands them on (Mono's DoEvents hands no Tab or Return on).
    Private Shared Sub RunSteps(f As Form, steps As IEnumerable(Of Action))
        Dim queue As New Queue(Of Action)(steps), t As New Timer With {.Interval = 60}
        AddHandler t.Tick, Sub()
                               If queue.Count = 0 Then t.Stop() : f.Close() Else queue.Dequeue()()
                           End Sub
        t.Start()
        Application.Run(f)
    End Sub

    Private Shared Sub Post(msg As Integer, wParam As Integer, Optional target As Control = Nothing, Optional lParam As Integer = 0)
        Dim xplat = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI")
        Dim hwnd = If(target IsNot Nothing, target.Handle, CType(xplat.GetMethod("GetFocus", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing), IntPtr))
        Dim post = xplat.GetMethods(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).First(Function(m) m.Name = "PostMessage" AndAlso m.GetParameters().Length = 4)
        post.Invoke(Nothing, {hwnd, [Enum].ToObject(post.GetParameters()(1).ParameterType, msg), New IntPtr(wParam), New IntPtr(lParam)})
    End Sub

    Private Shared Sub Press(k As Integer)
        Post(&H100, k) : Post(&H101, k)
    End Sub

    Private Shared Function Key(k As Keys) As Action
        Return Sub() Press(k)
    End Function

    Private Shared Function TypeText(text As String) As IEnumerable(Of Action)
        Return text.Select(Function(c) CType(Sub() Press(AscW(Char.ToUpper(c))), Action))
    End Function

    Private Shared Function Click(dg As DataGridView, column As String, row As Func(Of Integer)) As Action
        Return Sub()
                   Dim r = dg.GetCellDisplayRectangle(dg.Columns(column).Index, row(), False), lp = (r.Y + r.Height \ 2) << 16 Or (r.X + 5)
                   Post(&H201, 1, dg, lp) : Post(&H202, 0, dg, lp)
               End Sub
    End Function

    ''' <summary>C1: the editable grid shows the table; an edit, a row typed into the new-row line (ID, Tab, ORT, Tab,
    ''' PLZ, Return) and a deleted row are saved together; the new-row line left untouched adds nothing.</summary>
    <Fact>
    Public Sub C1_GenericDataGridView_SavesEditInsertDeleteInOneTransaction()
        Dim ds = TestDatabase.Create("ui_c1", Schema)
        Using f As New GenericDataGridView(ds, "T_ORT", True, {"ID"})
            Dim dg = f.Datagrid, saved As Boolean?
            Dim steps As New List(Of Action) From {Click(dg, "ORT", Function() 2), Key(Keys.F2)}
            steps.AddRange(TypeText("enns"))
            steps.Add(Key(Keys.Return))
            steps.Add(Click(dg, "ID", Function() dg.Rows.Count - 1))
            For Each typed In {"5", "ried", "4910"}
                steps.AddRange(TypeText(typed))
                steps.Add(Key(If(typed = "4910", Keys.Return, Keys.Tab)))
            Next
            steps.Add(Click(dg, "delete", Function() 1))
            steps.Add(Sub() f.SaveButton.PerformClick())
            steps.Add(Sub() saved = Not f.SaveButton.Enabled)
            RunSteps(f, steps)
            Assert.True(saved)
        End Using
        Assert.Equal("Linz,enns,ried", Names(ds))
        Assert.Equal(4910, CInt(ds.RunQuery("SELECT PLZ FROM T_ORT WHERE ID = 5").Rows(0)(0)))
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
    ''' (Ctrl+Shift) and ExportDGV export the grid, without its new-row line, to Excel files that read back, and the
    ''' panel closes.</summary>
    <Fact>
    Public Sub C2_ServiceProvider_PanelExportsExcelAndCloses()
        Dim ds = TestDatabase.Create("ui_c2", Schema & ";ALTER TABLE T_ORT ADD FLAECHE DECIMAL(9,2) NULL;UPDATE T_ORT SET FLAECHE = ID * 1.25")
        Using f As New Form(), dg As New DataGridView With {.AllowUserToAddRows = True, .Size = New Drawing.Size(400, 300)}
            f.Controls.Add(dg)
            f.Show()
            DataGridViewServiceProvider.Register(dg)
            DataGridViewServiceProvider.StyleDataGrid(dg)
            DataGridViewServiceProvider.Fill(dg, ds.RunQuery("SELECT * FROM T_ORT ORDER BY ID").DefaultView)
            Assert.Equal(4, dg.Rows.Count)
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
            Assert.Equal(3, rows.Count)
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
            Assert.Equal(3, rows.Count)
            Assert.Equal({2, "Wels", 2.5D}, {CInt(rows(1)("ID")), rows(1)("ORT"), CDec(rows(1)("FLAECHE"))})

            panel.Controls.OfType(Of Button).Single(Function(b) b.Text = "X").PerformClick()
            Assert.Empty(dg.Controls.OfType(Of ucDGVSPFunc))
        End Using
    End Sub

    ''' <summary>C2: a registered grid is let go once its form is closed, so the closed form is not kept alive.</summary>
    <Fact>
    Public Sub C2_ServiceProvider_LetsGoOfTheGridOfAClosedForm()
        Dim grid = GridOfAClosedForm()
        For i = 1 To 3
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Next
        Assert.False(grid.IsAlive)
    End Sub

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Shared Function GridOfAClosedForm() As WeakReference
        Dim f As New Form(), dg As New DataGridView()
        f.Controls.Add(dg)
        f.Show()
        DataGridViewServiceProvider.Register(dg)
        f.Close()
        Return New WeakReference(dg)
    End Function

    ''' <summary>C2: the panel's print (page setup OK, then the preview) puts each row's text under its column's
    ''' header; a check box column takes its width on the page, though nothing is printed in it.</summary>
    <Fact>
    Public Sub C2_ServiceProvider_PrintKeepsCellsUnderTheirHeaders()
        Dim t As New DataTable
        t.Columns.Add("Aktiv", GetType(Boolean)) : t.Columns.Add("Ort", GetType(String))
        t.Rows.Add(True, "Linz") : t.Rows.Add(False, "Wels")
        Using f As New Form(), dg As New DataGridView With {.AllowUserToAddRows = False, .Size = New Drawing.Size(400, 300)}
            f.Controls.Add(dg)
            f.Show()
            DataGridViewServiceProvider.Register(dg)
            DataGridViewServiceProvider.Fill(dg, t)
            dg.Columns("Aktiv").Width = 300 : dg.Columns("Ort").Width = 100
            GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(dg, {New KeyEventArgs(Keys.ShiftKey Or Keys.Control)})
            Dim page As Drawing.Bitmap = Nothing, top As Integer
            Dim answer As New Timer With {.Interval = 200}
            AddHandler answer.Tick, Sub()
                                        For Each d In Application.OpenForms.Cast(Of Form).Where(Function(x) x IsNot f).ToList()
                                            Dim preview = TryCast(d, PrintPreviewDialog)
                                            If preview Is Nothing Then
                                                If d.AcceptButton IsNot Nothing Then CType(d.AcceptButton, Button).PerformClick()
                                            ElseIf page Is Nothing Then
                                                ' the first page as the preview renders it
                                                Dim controller As New Drawing.Printing.PreviewPrintController
                                                preview.Document.PrintController = controller
                                                preview.Document.Print()
                                                page = CType(controller.GetPreviewPageInfo()(0).Image, Drawing.Bitmap)
                                                top = preview.Document.DefaultPageSettings.Margins.Top
                                                preview.Close()
                                            End If
                                        Next
                                    End Sub
            answer.Start()
            dg.Controls.OfType(Of ucDGVSPFunc).Single().Controls.OfType(Of Button).Single(Function(b) b.Text = "Drucken").PerformClick()
            answer.Dispose()
            ' The rows' text, below the header's rule, starts under Ort, right of the wide check box column.
            Dim inkLeft = Enumerable.Range(0, page.Width).First(Function(x) Enumerable.Range(top + 20, 80).Any(Function(y) page.GetPixel(x, y).GetBrightness() < 0.5))
            Assert.True(inkLeft > page.Width \ 2, "row text starts at " & inkLeft)
        End Using
    End Sub

End Class
