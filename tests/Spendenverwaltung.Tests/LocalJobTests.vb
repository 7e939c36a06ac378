Imports System.Windows.Forms
Imports Spendenverwaltung
Imports Xunit

''' <summary>
''' Jobs S1-S7 and S11: FMain as the program starts it, on a fresh database.
''' </summary>
Public Class LocalJobTests
    Inherits FormTest

    <Fact>
    Public Sub S1_Start_CreatesAndUpgradesDatabaseAndLoadsGrid()
        Assert.True(IO.File.Exists(IO.Path.Combine(Folder, "Spenden.sqlite")))
        Dim cols = Query("select * from Spenden").Columns
        Assert.True(cols.Contains("REFNR") AndAlso cols.Contains("BMFCHECK") AndAlso cols.Contains("BMITEST"))
        Assert.IsType(Of DataTable)(Form.dgvSpenden.DataSource)
        Assert.Contains("FMain_Load: Startup", IO.File.ReadAllText(IO.Path.Combine(Folder, "Log.log")))
        Assert.False(Form.tsmiTestSystem.Visible)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub S2_SettingsDialog_SavesValuesTheCodeReads()
        Run(Sub() Form.tsmiSettings.PerformClick(), onDialog:=Sub(f)
                                                                 Dim s = DirectCast(f, FSettings)
                                                                 s.tbTid.Text = "TID42"
                                                                 s.tbBenid.Text = "benutzer"
                                                                 s.tbPin.Text = "geheim-pin"
                                                                 s.tbBereichsNummer.Text = "77"
                                                                 s.cbIsTestvbBK.Checked = True
                                                                 s.bOK.PerformClick()
                                                             End Sub)
        Assert.Equal("TID42", Settings.tid)
        Assert.Equal("77", Settings.BereichsNummer)
        Assert.NotEqual("geheim-pin", Settings.pin)
        Assert.Equal("geheim-pin", TORTERIO.Crypto.AESCrypto.DecryptByPassword(Settings.pin, "abcdef", "zyxwvu"))
        Assert.Equal("benutzer", TORTERIO.Crypto.AESCrypto.DecryptByPassword(Settings.benid, "abcdef", "zyxwvu"))
        ' the test banner follows the saved test switch
        Assert.True(Form.tsmiTestSystem.Visible)
        Settings.IsTestvbBK = False
    End Sub

    <Fact>
    Public Sub S3_TypedDonation_IsSavedAndReloaded_NonNumericAmountRefused()
        Dim grid = Form.dgvSpenden
        Run(Sub()
                grid.CurrentCell = grid.Rows(grid.NewRowIndex).Cells("colVorName")
                grid.BeginEdit(True)
                ' Mono moves the current cell into the row it opened for the entry
                grid.CurrentRow.Cells("colVorName").Value = "Anna"
                grid.EndEdit()
            End Sub)
        Dim saved = Query("select UID, NR from Spenden where VORNAME = 'Anna'")
        Assert.Equal(1, saved.Rows.Count)
        Assert.Equal(1L, CLng(saved.Rows(0)("NR")))
        Dim uid = CType(saved.Rows(0)("UID"), Guid)
        Run(Sub() Form.bReload.PerformClick())

        ' the grid's validation refuses text in amount, year and postcode
        Assert.True(Validating(Form.colSpende, GridRow(uid), "zwölf"))
        Assert.True(Validating(Form.colSpendenJahr, GridRow(uid), "2O24"))
        Assert.True(Validating(Form.colPLZ, GridRow(uid), "A-1010"))
        Assert.False(Validating(Form.colPLZ, GridRow(uid), ""))
        Assert.False(Validating(Form.colSpende, GridRow(uid), "12,50"))
        Run(Sub()
                grid.CurrentCell = GridRow(uid).Cells("colSpende")
                grid.BeginEdit(True)
                grid.CurrentCell.Value = 12.5
                grid.EndEdit()
            End Sub)
        Run(Sub() Form.bReload.PerformClick())
        Assert.Equal(12.5, CDbl(Query("select SPENDE from Spenden where VORNAME = 'Anna'").Rows(0)(0)))
        Assert.Equal(1L, CLng(Query("select count(*) from Spenden").Rows(0)(0)))
        Assert.Equal("Anna", GridRow(uid).Cells("colVorName").Value)
    End Sub

    ''' <summary>
    ''' Raises the grid's cell validation for a typed text; True when the input is refused.
    ''' </summary>
    Private Function Validating(column As DataGridViewColumn, row As DataGridViewRow, typed As String) As Boolean
        Dim e = CType(Activator.CreateInstance(GetType(DataGridViewCellValidatingEventArgs), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, New Object() {column.Index, row.Index, typed}, Nothing), DataGridViewCellValidatingEventArgs)
        GetType(DataGridView).GetMethod("OnCellValidating", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form.dgvSpenden, {e})
        Return e.Cancel
    End Function

    <Fact>
    Public Sub S4_DeleteOneAndTicked_SubmittedRowRefused()
        Dim a = AddDonation("Alois", "Eins", #1/1/1980#, 10, 2025)
        Dim b = AddDonation("Berta", "Zwei", #1/2/1981#, 20, 2025)
        Dim c = AddDonation("Carl", "Drei", #1/3/1982#, 30, 2025)
        Dim d = AddDonation("Dora", "Vier", #1/4/1983#, 40, 2025)
        DBLayer.SpendeFreigegeben(DBLayer.DataSource, d, Guid.NewGuid, "2025-01-01-1-00-00-000", False)
        Run(Sub() Form.bReload.PerformClick())

        Run(Sub() ClickCell("CellContentClick", Form.colDelete, GridRow(a)))
        Run(Sub() ClickCell("CellContentClick", Form.colDelete, GridRow(d)))
        Assert.Contains(Messages, Function(m) m.Contains("bereits übermittelt"))

        GridRow(b).Cells("colMultiDelete").Value = True
        GridRow(d).Cells("colMultiDelete").Value = True
        Run(Sub() Form.bDelete.PerformClick())

        Dim deleted = Query("select VORNAME from Spenden where DELETED = 1 order by VORNAME").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString)
        Assert.Equal({"Alois", "Berta"}, deleted)
        Assert.Equal(2, Form.dgvSpenden.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
        Assert.DoesNotContain(Messages, Function(m) m.Contains("Fehler"))
        Assert.DoesNotContain("Error", IO.File.ReadAllText("Log.log"))
    End Sub

    <Fact>
    Public Sub S5_CopyDonor_ClipboardImport_CopyReferenceNumber()
        Dim a = AddDonation("Max", "Muster", #5/1/1980#, 50, 2025)
        DBLayer.SpendeSetvbPK(DBLayer.DataSource, a, "VBPK-A", False)
        Run(Sub() Form.bReload.PerformClick())
        GridRow(a).Selected = True
        Run(Sub() Form.KopierenToolStripMenuItem.PerformClick())
        Dim copies = Query("select ifnull(vbPK,'') as V, SPENDE from Spenden where NACHNAME = 'Muster' order by V")
        Assert.Equal(2, copies.Rows.Count)
        Assert.Equal("", copies.Rows(0)("V"))
        Assert.Equal(50.0, CDbl(copies.Rows(0)("SPENDE")))

        Clipboard.SetText("Vorname" & vbTab & "Nachname" & vbTab & "Geburtsdatum" & vbTab & "Spende" & vbTab & "Spendenjahr" & vbCrLf &
                          "Eva" & vbTab & "Import" & vbTab & "02.03.1990" & vbTab & "25,50 €" & vbTab & "2024" & vbCrLf &
                          "Udo" & vbTab & "Import" & vbTab & "04.05.1970" & vbTab & "100" & vbTab & "2025" & vbCrLf)
        Run(Sub() Form.tsmiClipboardImport.PerformClick())
        Dim imported = Query("select VORNAME, SPENDE, SPENDENJAHR, strftime('%Y-%m-%d', GEB_DATUM) as G from Spenden where NACHNAME = 'Import' order by VORNAME")
        Assert.Equal(2, imported.Rows.Count)
        Assert.Equal(25.5, CDbl(imported.Rows(0)("SPENDE")))
        Assert.Equal(2024L, CLng(imported.Rows(0)("SPENDENJAHR")))
        Assert.Equal("1990-03-02", imported.Rows(0)("G"))

        DBLayer.SpendeFreigegeben(DBLayer.DataSource, a, Guid.NewGuid, "2025-03-05-9-07-12-345", False)
        Run(Sub() Form.bReload.PerformClick())
        GridRow(a).Selected = True
        Run(Sub() Form.tsmiRefNrCopy.PerformClick())
        Assert.Equal("2025-03-05-9-07-12-345", Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub S6_Filters_And_DuplicateFlag()
        Dim p1 = AddDonation("Max", "Muster", #5/1/1980#, 50, 2025)
        Dim p2 = AddDonation("Eva", "Zu", #1/1/1990#, 20, 2025)
        Dim p3 = AddDonation("Ida", "Alt", #1/1/1970#, 30, 2024)
        Dim p4 = AddDonation("max", "MUSTER", #5/1/1980#, 60, 2025)
        DBLayer.SpendeFreigegeben(DBLayer.DataSource, p2, Guid.NewGuid, "R2", False)
        Run(Sub() Form.bReload.PerformClick())

        Dim dbl = CType(Form.dgvSpenden.DataSource, DataTable).Rows.Cast(Of DataRow).Where(Function(r) CBool(r("DOUBLE"))).Select(Function(r) CType(r("UID"), Guid))
        Assert.Equal({p1, p4}.OrderBy(Function(g) g), dbl.OrderBy(Function(g) g))

        Form.cbShowOpen.Checked = True
        Assert.Equal({p1, p3, p4}.OrderBy(Function(g) g), Shown())
        Form.cbShowOpen.Checked = False
        Form.cbShowClosed.Checked = True
        Assert.Equal({p2}, Shown())
        Form.cbShowClosed.Checked = False
        Form.nudYearFilter.Value = 2024
        Form.cbYearFilterActive.Checked = True
        Assert.Equal({p3}, Shown())
        Form.cbYearFilterActive.Checked = False
        Form.cbFilterDouble.Checked = True
        Assert.Equal({p1, p4}.OrderBy(Function(g) g), Shown())
        Form.cbFilterDouble.Checked = False

        ' grid header: a click sorts, the header's filter menu keeps the ticked values
        Run(Sub() HeaderClick(Form.colSpende, 2))
        Assert.Equal({p2, p3, p1, p4}, Form.dgvSpenden.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) CType(r.Cells("colUID").Value, Guid)))
        Dim menu = CType(Form.colSpendenJahr.HeaderCell, TORTERIO.ADGV.ADGVColumnHeaderCell).FilterMenu
        Run(Sub() HeaderClick(Form.colSpendenJahr, Form.dgvSpenden.GetCellDisplayRectangle(Form.colSpendenJahr.Index, -1, False).Width - 4))
        menu.FilterUnCheckNode("2024")
        Run(Sub() menu.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = "OK").PerformClick())
        Assert.Equal({p1, p2, p4}.OrderBy(Function(g) g), Shown())
        Form.dgvSpenden.ClearFilter(True)

        Form.dgfbSpenden.SetFiltertext = "Alt"
        Dim until = Now.AddSeconds(3)
        While Shown().Count <> 1 AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        Assert.Equal({p3}, Shown())
    End Sub

    ' S6: the search box takes wildcard and bracket characters as plain text.
    <Fact>
    Public Sub S6_FilterText_WithWildcardOrBracket()
        Dim a = AddDonation("Max", "Muster [Firma]", #5/1/1980#, 50, 2025)
        AddDonation("Eva", "Zu", #1/1/1990#, 20, 2025)
        Run(Sub() Form.bReload.PerformClick())
        Dim done = False
        AddHandler Form.dgfbSpenden.FilterCompleted, Sub() done = True
        For Each t In {"[Firma]", "Mus*er"}
            done = False
            Run(Sub()
                    Form.dgfbSpenden.SetFiltertext = t
                    Dim until = Now.AddSeconds(3)
                    While Not done AndAlso Now < until
                        Application.DoEvents()
                        Threading.Thread.Sleep(50)
                    End While
                End Sub)
            Assert.True(done)
            Assert.Equal(If(t = "[Firma]", {a}, {}), Shown())
        Next
        Assert.Equal({"'%' und '*' sind in der Suche nicht erlaubt"}, Messages)
    End Sub

    Private Sub HeaderClick(column As DataGridViewColumn, x As Integer)
        Dim e As New DataGridViewCellMouseEventArgs(column.Index, -1, x, 5, New MouseEventArgs(MouseButtons.Left, 1, x, 5, 0))
        GetType(DataGridView).GetMethod("OnColumnHeaderMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form.dgvSpenden, {e})
    End Sub

    Private Function Shown() As IEnumerable(Of Guid)
        Return Form.dgvSpenden.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) CType(r.Cells("colUID").Value, Guid)).OrderBy(Function(g) g).ToList
    End Function

    <Fact>
    Public Sub S7_Reload_KeepsSelection_LogHasOneEntryPerLine_AndOpens()
        Dim a = AddDonation("Max", "Muster", #5/1/1980#, 50, 2025)
        Run(Sub() Form.bReload.PerformClick())
        GridRow(a).Selected = True
        Dim b = AddDonation("Neu", "Nach", #1/1/1990#, 5, 2025)
        Run(Sub() Form.bReload.PerformClick())
        Assert.Equal(a, CType(Form.dgvSpenden.SelectedRows(0).Cells("colUID").Value, Guid))
        Assert.Equal("Neu", GridRow(b).Cells("colVorName").Value)

        DBLayer.Log("zweiter Eintrag", "Test")
        Assert.Equal(2, IO.File.ReadAllLines("Log.log").Count(Function(l) l.Contains(": Info: ")))
        Assert.Equal({"Log.log"}, Opened({"Log.log"}, Sub() Run(Sub() Form.tsmiLog.PerformClick())))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub S11_HelpEntries_HandAddressToShell()
        Dim shellArgs = Opened({"mailto:spenden.hotline@support.example", "www.support.example/Feuerwehr/Spenden"},
                               Sub()
                                   Run(Sub() Form.tsmiSupport.PerformClick())
                                   Run(Sub() Form.tsmiInfoWeb.PerformClick())
                               End Sub)
        Assert.Equal({"mailto:spenden.hotline@support.example", "www.support.example/Feuerwehr/Spenden"}, shellArgs)
        Assert.Empty(Messages)
    End Sub

    ''' <summary>
    ''' What the shell was asked to open. Mono 6.8 hands a file or address to the shell by running
    ''' a program of that name from the working folder (its xdg-open fallback never runs), so a
    ''' recorder of each address stands there; it exits before lines the program appends (Log.log).
    ''' </summary>
    Private Function Opened(addresses As String(), action As Action) As String()
        Dim record = IO.Path.Combine(Folder, "opened.txt")
        For Each address In addresses
            Dim file = IO.Path.Combine(Folder, address)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, "#!/bin/sh" & vbLf & "echo '" & address & "' >> '" & record & "'" & vbLf & "exit" & vbLf)
            Process.Start("chmod", "+x '" & file & "'").WaitForExit()
        Next
        action()
        Dim until = Now.AddSeconds(5)
        While Now < until AndAlso (Not IO.File.Exists(record) OrElse IO.File.ReadAllLines(record).Length < addresses.Length)
            Threading.Thread.Sleep(50)
        End While
        Return If(IO.File.Exists(record), IO.File.ReadAllLines(record), {})
    End Function
End Class
