Imports Begehung.Core
Imports TORTERIO.BLL.DRARALIO
Imports TORTERIO.PlugInLib
Imports Xunit

''' <summary>BG5: a round's default report; BG6: a round's documents, from the round list as the start shows it.</summary>
<Collection("bgh")>
Public Class ReportTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    ''' <summary>Clicks the cell of the given column in the row of round "Runde 2".</summary>
    Private Shared Sub ClickRound2(uc As ucRGList, column As String)
        Dim rg = Ctl(Of DataGridView)(uc, "dgRGList")
        Dim lieg = Ctl(Of DataGridView)(uc, "dgLiegObjList")
        lieg.ClearSelection()
        lieg.Rows.Cast(Of DataGridViewRow).First(Function(r) CType(r.DataBoundItem, DataRowView)("RKVID").ToString() = "100001-001").Selected = True
        Application.DoEvents()
        Dim row = rg.Rows.Cast(Of DataGridViewRow).First(Function(r) CType(r.DataBoundItem, DataRowView)("BESCHREIBUNG").ToString() = "Runde 2")
        rg.ClearSelection()
        row.Selected = True
        Invoke(uc, "dgRGList_CellContentClick", rg, New DataGridViewCellEventArgs(Ctl(Of DataGridViewColumn)(uc, column).Index, row.Index))
    End Sub

    <Fact>
    Public Sub DefaultReportWritesTheRoundsWorkbook()
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "bgh_reports")
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "Rundgangsdaten.xltx"), "")
        PlugInManager.ReportsPath = dir
        db.Ds.ExcecuteNonQuery("UPDATE BGH.RG_TYP SET DEFAULT_REPORT = 'Rundgangsdaten' WHERE RG_TYP_ID = 1")
        Dim docs = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Dim before = IO.Directory.GetFiles(docs, "Rundgangsdaten_*.xlsx")
        Dim uc As New ucRGList
        Using f = Shown(uc)
            Answer("No")
            ClickRound2(uc, "colDefaultReport")
        End Using
        For Each r In Application.OpenForms.OfType(Of FReports).ToList()
            r.Close()
        Next
        Dim made = IO.Directory.GetFiles(docs, "Rundgangsdaten_*.xlsx").Except(before).Single()
        Using zip = IO.Compression.ZipFile.OpenRead(made)
            Dim text = String.Join("", zip.Entries.Where(Function(e) e.FullName.StartsWith("xl/")).Select(Function(e) New IO.StreamReader(e.Open()).ReadToEnd()))
            Assert.Contains("Runde 2", text)
            Assert.DoesNotContain("Runde 1", text)
        End Using
        IO.File.Delete(made)
    End Sub

    <Fact>
    Public Sub DefaultWordReportFillsTheTemplate()
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "bgh_reports")
        IO.Directory.CreateDirectory(dir)
        Dim template = IO.Path.Combine(dir, "Rundgangsbericht.dotx")
        Using zip = IO.Compression.ZipFile.Open(template, IO.Compression.ZipArchiveMode.Create)
            Using w As New IO.StreamWriter(zip.CreateEntry("word/document.xml").Open())
                w.Write("<w:document><w:t>Bericht «BESCHREIBUNG»</w:t></w:document>")
            End Using
        End Using
        PlugInManager.ReportsPath = dir
        db.Ds.ExcecuteNonQuery("UPDATE BGH.RG_TYP SET DEFAULT_REPORT = 'Rundgangsbericht' WHERE RG_TYP_ID = 1")
        Dim docs = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Dim before = IO.Directory.GetFiles(docs, "Rundgangsbericht_*.docx")
        Dim uc As New ucRGList
        Using f = Shown(uc)
            Answer("No")
            ClickRound2(uc, "colDefaultReport")
        End Using
        IO.File.Delete(template)
        Dim made = IO.Directory.GetFiles(docs, "Rundgangsbericht_*.docx").Except(before).Single()
        Using zip = IO.Compression.ZipFile.OpenRead(made)
            Assert.Contains("Bericht Runde 2<", New IO.StreamReader(zip.GetEntry("word/document.xml").Open()).ReadToEnd())
        End Using
        IO.File.Delete(made)
    End Sub

    <Fact>
    Public Sub DocumentsOpenTheRoundsFolder()
        Dim title As String = Nothing, folder As String = Nothing
        Dim uc As New ucRGList
        Using f = Shown(uc)
            OnOpen(Of FDoc)(Sub(d)
                                title = d.Text
                                folder = d.Folder
                            End Sub)
            ClickRound2(uc, "colDocuments")
        End Using
        Assert.Equal("Bestand_20260210000000", title)
        Assert.EndsWith(IO.Path.Combine("3000", "100001-001-" & db.Rg(1).ToString()), folder)
        Assert.Equal("BEGEHUNG", db.Scalar("SELECT SCHLUESSEL FROM T_DOC_KATEGORIE WHERE ID = '3000'"))
    End Sub
End Class
