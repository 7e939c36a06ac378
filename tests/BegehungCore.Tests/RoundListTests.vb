Imports Begehung.Core
Imports TORTERIO
Imports TORTERIO.ADGV
Imports Xunit

''' <summary>BG1: the round list screen ucRGList as the start shows it.</summary>
<Collection("bgh")>
Public Class RoundListTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    Private Shared Function Keys(g As DataGridView) As String()
        Return g.Rows.Cast(Of DataGridViewRow).Select(Function(r) CType(r.DataBoundItem, DataRowView)("RKVID").ToString()).OrderBy(Function(k) k).ToArray()
    End Function

    <Fact>
    Public Sub StartReadsTheSettingsFile()
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "bgh_start_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "RKVView.xml"), "<RKVView><Property name=""RKVView.Documents.DocServerPath"" value=""/srv/docs"" /></RKVView>")
        BegehungStart.Program.LoadSettings(dir)
        Assert.Equal("/srv/docs", PropertyService.Get(PropertyService.RKVView_Documents_DocServerPath))
    End Sub

    <Fact>
    Public Sub PropertyListFiltersByRoundsAndShowsTheirStates()
        PropertyService.Set("RKVView.Begehung.ShowRGOnly", True)
        Dim uc As New ucRGList
        Using f = Shown(uc)
            Dim lieg = Ctl(Of DataGridView)(uc, "dgLiegObjList")
            Assert.Equal({"100001-001", "100002-001"}, Keys(lieg))
            Dim first = CType(lieg.Rows.Cast(Of DataGridViewRow).First(Function(r) CType(r.DataBoundItem, DataRowView)("RKVID").ToString() = "100002-001").DataBoundItem, DataRowView)
            Assert.Equal("1 Abgeschlossen", first("STATUS_TEXT").ToString())
            Ctl(Of CheckBox)(uc, "chkShowRGOnly").Checked = False
            Application.DoEvents()
            Assert.Equal({"100001", "100001-001", "100002", "100002-001"}, Keys(lieg))
        End Using
    End Sub

    <Fact>
    Public Sub SavedColumnLayoutIsAppliedToTheNextList()
        Dim uc As New ucRGList
        Using f = Shown(uc)
            Dim lieg = Ctl(Of DataGridView)(uc, "dgLiegObjList")
            lieg.Columns(1).Width = 211
            Invoke(uc, "cmdSaveView_Click", uc, EventArgs.Empty)
        End Using
        Dim uc2 As New ucRGList
        Using f = Shown(uc2)
            Assert.Equal(211, Ctl(Of DataGridView)(uc2, "dgLiegObjList").Columns(1).Width)
        End Using
    End Sub

    <Fact>
    Public Sub SavedFilterIsAppliedToTheNextListAndCleared()
        PropertyService.Set("RKVView.Begehung.ShowRGOnly", True)
        Dim uc As New ucRGList
        Using f = Shown(uc)
            Dim lieg = Ctl(Of AdvancedDataGridView)(uc, "dgLiegObjList")
            Dim col = lieg.Columns("colObjBez"), menu = CType(col.HeaderCell, ADGVColumnHeaderCell).FilterMenu
            menu.Show(lieg, col, Drawing.Point.Empty)
            menu.FilterUnCheckNode("Turnsaal")
            menu.FilterCommit()
            Assert.Equal({"100001-001"}, Keys(lieg))
            Invoke(uc, "cmdSaveView_Click", uc, EventArgs.Empty)
        End Using
        ' Choosing the list applies its saved view; "clear all filters" shows every row again.
        Dim uc2 As New ucRGList
        Using f = Shown(uc2)
            Dim lieg = Ctl(Of AdvancedDataGridView)(uc2, "dgLiegObjList")
            PickList(uc2, "ListType", CInt(ucRGList.ListTypes.Rundgangsliste).ToString())
            PickList(uc2, "Name", "Liegenschaftsliste")
            Assert.Equal({"100001-001"}, Keys(lieg))
            Invoke(uc2, "btnClearFilter_Click", uc2, EventArgs.Empty)
            Assert.Equal({"100001-001", "100002-001"}, Keys(lieg))
            Invoke(uc2, "cmdSaveView_Click", uc2, EventArgs.Empty)
        End Using
    End Sub

    ''' <summary>The customer setup deleted the property list type and then read the deleted row.</summary>
    <Fact>
    Public Sub CustomerSetupDropsThePropertyList()
        Dim uc As New ucRGList
        Using f = Shown(uc)
            PropertyService.Set("RKVView.Costumer", "solvalix_brandschutz")
            Try
                uc.CheckCustomerSetup()
            Finally
                PropertyService.Set("RKVView.Costumer", "")
            End Try
            Assert.DoesNotContain(uc.ListTypesView.Cast(Of DataRowView), Function(r) r("Name").ToString() = "Liegenschaftsliste")
        End Using
    End Sub

    Private Shared Function Row(g As DataGridView, col As String, value As String) As DataGridViewRow
        Return g.Rows.Cast(Of DataGridViewRow).First(Function(r) CType(r.DataBoundItem, DataRowView)(col).ToString() = value)
    End Function

    Private Shared Sub SelectRow(g As DataGridView, col As String, value As String)
        g.ClearSelection()
        Row(g, col, value).Selected = True
        Application.DoEvents()
    End Sub

    Private Shared Sub PickList(uc As ucRGList, col As String, value As String)
        Dim cmb = Ctl(Of ComboBox)(uc, "cmbListType")
        cmb.SelectedIndex = cmb.Items.Cast(Of DataRowView).ToList().FindIndex(Function(r) r(col).ToString() = value)
        Application.DoEvents()
    End Sub

    Private Shared Function Descriptions(g As DataGridView) As String()
        Return Values(g, "BESCHREIBUNG").OrderBy(Function(k) k).ToArray()
    End Function

    Private Shared Function Values(g As DataGridView, col As String) As String()
        Return g.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) CType(r.DataBoundItem, DataRowView)(col).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub EachListTypeShowsItsRounds()
        PropertyService.Set("RKVView.Begehung.ShowRGOnly", True)
        Dim uc As New ucRGList
        Using f = Shown(uc)
            Dim rg = Ctl(Of DataGridView)(uc, "dgRGList")
            SelectRow(Ctl(Of DataGridView)(uc, "dgLiegObjList"), "RKVID", "100001-001")
            Assert.Equal({"Runde 1", "Runde 2"}, Descriptions(rg))
            PickList(uc, "ListType", CInt(ucRGList.ListTypes.Rundgangsliste).ToString())
            Assert.Equal({"Runde 1", "Runde 2"}, Descriptions(rg))
            Ctl(Of CheckBox)(uc, "chkShowClosed").Checked = True
            Assert.Equal({"Runde 1", "Runde 2", "Runde 3"}, Descriptions(rg))
            ' The equipment list of the view BGHRootHIDs_Anlagen: only the device with a round.
            PickList(uc, "Name", "Anlagen")
            Dim anl = Ctl(Of DataGridView)(uc, "dgAnlagenList")
            Assert.Equal("1 Abgeschlossen", CType(Row(anl, "HID", "A1-1").DataBoundItem, DataRowView)("STATUS_TEXT"))
            Assert.Equal(1, anl.Rows.Count)
            SelectRow(anl, "HID", "A1-1")
            Assert.Equal({"Runde 3"}, Descriptions(rg))
        End Using
    End Sub

    ''' <summary>BG5: the report by workplace, employee and month, opened from the menu on an equipment list of a year
    ''' ("2026_…"), lists the chosen workplace, the creators of that year's rounds and the months the rounds began.</summary>
    <Fact>
    Public Sub SolvalixReportListsWorkplaceEmployeesAndMonths()
        db.Ds.ExcecuteNonQuery("CREATE VIEW TORTERIO_DOX.BGHRootHIDs_2026_Arbeitsstaetten AS SELECT HID AS [HID;Anlage], HID AS ORIG_HID, NAME FROM TORTERIO_DOX.PIDX")
        db.Ds.ExcecuteNonQuery("UPDATE BGH.RG SET BEGINN_DT = CRDAT WHERE RG_ID IN (@a, @b)", db.Ds.GetNewParameter("@a", db.Rg(0)), db.Ds.GetNewParameter("@b", db.Rg(1)))
        Dim lists As New List(Of String())
        Dim uc As New ucRGList
        Using f = Shown(uc)
            PickList(uc, "Name", "2026_Arbeitsstaetten")
            SelectRow(Ctl(Of DataGridView)(uc, "dgAnlagenList"), "HID", "A1-1")
            OnOpen(Of ReportSOLVALIX)(Sub(r)
                                          lists.Add({Ctl(Of TextBox)(r, "tbAst").Text})
                                          lists.Add(Values(Ctl(Of DataGridView)(r, "dgMitarbeiter"), "Name"))
                                          lists.Add(Values(Ctl(Of DataGridView)(r, "dgMonat"), "Date"))
                                      End Sub)
            Ctl(Of ToolStripMenuItem)(uc, "mnuReport").PerformClick()
        End Using
        Assert.Equal({"Heizung"}, lists(0))
        Assert.Equal({"Test User"}, lists(1))
        Assert.Equal({"2026/02", "2026/01"}, lists(2).Where(Function(m) m <> ""))
    End Sub

    <Fact>
    Public Sub RoundIsEditedInlineEnabledAndCopied()
        Dim uc As New ucRGList
        Using f = Shown(uc)
            Dim rg = Ctl(Of DataGridView)(uc, "dgRGList")
            SelectRow(Ctl(Of DataGridView)(uc, "dgLiegObjList"), "RKVID", "100001-001")
            SelectRow(rg, "BESCHREIBUNG", "Runde 1")
            Row(rg, "BESCHREIBUNG", "Runde 1").Cells.Cast(Of DataGridViewCell).First(Function(c) c.OwningColumn.DataPropertyName = "BESCHREIBUNG_LANG").Value = "Dach und Keller"
            Assert.Equal("Dach und Keller", db.Scalar("SELECT BESCHREIBUNG_LANG FROM BGH.RG WHERE RG_ID = @p0", db.Rg(0)))
            Ctl(Of ToolStripMenuItem)(uc, "mnuEnableEmptyRGForGO").PerformClick()
            Assert.Equal(20, CInt(db.Scalar("SELECT STATUSNUM FROM BGH.RG WHERE RG_ID = @p0", db.Rg(0))))
            Answer("Yes")
            Ctl(Of ToolStripMenuItem)(uc, "mnuCopyRG").PerformClick()
            Assert.Equal(2L, CLng(db.Scalar("SELECT COUNT(*) FROM BGH.RG WHERE BESCHREIBUNG = 'Runde 1'")))
            Assert.Equal(3, rg.Rows.Count)
        End Using
    End Sub

    Private Shared Sub Send(c As Control, msg As Integer, wParam As Integer, x As Integer, y As Integer)
        Invoke(c, "WndProc", Message.Create(c.Handle, msg, New IntPtr(wParam), New IntPtr(y << 16 Or x)))
    End Sub

    ''' <summary>A click on the Beginn cell put the grid's text box in place of the date picker under Mono.</summary>
    <Fact>
    Public Sub BeginDateIsTypedIntoTheListAndStored()
        Dim uc As New ucRGList
        Using f = Shown(uc)
            Dim rg = Ctl(Of DataGridView)(uc, "dgRGList")
            SelectRow(Ctl(Of DataGridView)(uc, "dgLiegObjList"), "RKVID", "100001-001")
            SelectRow(rg, "BESCHREIBUNG", "Runde 2")
            Dim cell = Row(rg, "BESCHREIBUNG", "Runde 2").Cells("colBeginDT")
            For i = 1 To 2 ' the first click makes the cell current (scrolled into view), the second opens the picker
                Dim r = rg.GetCellDisplayRectangle(cell.ColumnIndex, cell.RowIndex, False)
                Send(rg, &H201, 1, r.X + 5, r.Y + r.Height \ 2) : Send(rg, &H202, 0, r.X + 5, r.Y + r.Height \ 2)
                Application.DoEvents()
            Next
            Dim picker = CType(rg.EditingControl, DateTimePicker), shown = picker.Value, day = shown.Day Mod 28 + 1
            Send(picker, &H201, 1, 5, picker.Height \ 2) ' the day part
            For Each c In day.ToString("00") : Send(picker, &H102, AscW(c), 0, 0) : Next
            picker.PreProcessMessage(Message.Create(picker.Handle, &H100, New IntPtr(Windows.Forms.Keys.Enter), IntPtr.Zero))
            Assert.Equal(New Date(shown.Year, shown.Month, day), CDate(db.Scalar("SELECT BEGINN_DT FROM BGH.RG WHERE RG_ID = @p0", db.Rg(1))).Date)
        End Using
    End Sub

    <Fact>
    Public Sub PersonsAreSavedAndShownAgain()
        Dim uc As New ucRGList
        Using f = Shown(uc)
            Dim rg = Ctl(Of DataGridView)(uc, "dgRGList")
            SelectRow(Ctl(Of DataGridView)(uc, "dgLiegObjList"), "RKVID", "100002-001")
            Ctl(Of CheckBox)(uc, "chkShowClosed").Checked = True
            SelectRow(rg, "BESCHREIBUNG", "Runde 3")
            Dim tb = Ctl(Of TextBox)(uc, "tbElektro")
            tb.Tag = "P2;P3;"
            tb.Text = "Maria Huber; Karl Berger"
            Invoke(uc, "cmdSave_Click", uc, EventArgs.Empty)
            Ctl(Of CheckBox)(uc, "chkShowClosed").Checked = False
            Ctl(Of CheckBox)(uc, "chkShowClosed").Checked = True
            SelectRow(rg, "BESCHREIBUNG", "Runde 3")
            Assert.Equal("P2;P3;", Ctl(Of TextBox)(uc, "tbElektro").Tag)
            Assert.Equal("Maria Huber; Karl Berger", Ctl(Of TextBox)(uc, "tbElektro").Text)
            ' The menu of recently assigned persons offers those of the creator's rounds of this type of the last
            ' twelve months; a click adds the person to another round and saves.
            db.Ds.ExcecuteNonQuery("UPDATE BGH.RG SET CRDAT = GETDATE() WHERE BESCHREIBUNG = 'Runde 3'")
            SelectRow(Ctl(Of DataGridView)(uc, "dgLiegObjList"), "RKVID", "100001-001")
            SelectRow(rg, "BESCHREIBUNG", "Runde 2")
            Dim cmd = Ctl(Of Button)(uc, "cmdElektro")
            Invoke(cmd, "WndProc", Message.Create(cmd.Handle, &H7B, cmd.Handle, New IntPtr(-1))) ' WM_CONTEXTMENU
            Assert.Equal({"BERGER K", "HUBER M"}, cmd.ContextMenuStrip.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
            ' (Mono's PerformClick does not tell the menu; its click does, through OnItemClicked.)
            Invoke(cmd.ContextMenuStrip, "OnItemClicked", New ToolStripItemClickedEventArgs(cmd.ContextMenuStrip.Items(1)))
            Assert.Equal("P2", db.Scalar("SELECT PERSON_PNR FROM BGH.RG_PERSONEN WHERE RG_ID = @p0 AND RG_PERSONENTYP_ID = 3", db.Rg(1)))
        End Using
    End Sub
End Class
