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

    ''' <summary>Makes the template the default report of round type 1, runs it for "Runde 2" from the list and
    ''' reads the new file in the user's documents folder.</summary>
    Private Function DefaultReport(template As String, writeTemplate As Action(Of String), made As String, read As Func(Of IO.Compression.ZipArchive, String)) As String
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "bgh_reports")
        IO.Directory.CreateDirectory(dir)
        IO.File.Delete(IO.Path.Combine(dir, template))
        writeTemplate(IO.Path.Combine(dir, template))
        PlugInManager.ReportsPath = dir
        db.Ds.ExcecuteNonQuery("UPDATE BGH.RG_TYP SET DEFAULT_REPORT = @name WHERE RG_TYP_ID = 1", db.Ds.GetNewParameter("@name", IO.Path.GetFileNameWithoutExtension(template)))
        Dim docs = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Dim before = IO.Directory.GetFiles(docs, made)
        Dim uc As New ucRGList
        Using f = Shown(uc)
            Answer("No")
            ClickRound2(uc, "colDefaultReport")
        End Using
        For Each r In Application.OpenForms.OfType(Of FReports).ToList()
            r.Close()
        Next
        IO.File.Delete(IO.Path.Combine(dir, template))
        Dim file = IO.Directory.GetFiles(docs, made).Except(before).Single()
        Try
            Using zip = IO.Compression.ZipFile.OpenRead(file)
                Return read(zip)
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Function

    <Fact>
    Public Sub DefaultReportWritesTheRoundsWorkbook()
        Dim text = DefaultReport("Rundgangsdaten.xltx", Sub(t) IO.File.WriteAllText(t, ""), "Rundgangsdaten_*.xlsx",
                                 Function(zip) String.Join("", zip.Entries.Where(Function(e) e.FullName.StartsWith("xl/")).Select(Function(e) New IO.StreamReader(e.Open()).ReadToEnd())))
        Assert.Contains("Runde 2", text)
        Assert.DoesNotContain("Runde 1", text)
    End Sub

    <Fact>
    Public Sub DefaultWordReportFillsTheTemplate()
        Dim text = DefaultReport("Rundgangsbericht.dotx", Sub(t)
                                                              Using zip = IO.Compression.ZipFile.Open(t, IO.Compression.ZipArchiveMode.Create)
                                                                  Using w As New IO.StreamWriter(zip.CreateEntry("word/document.xml").Open())
                                                                      w.Write("<w:document><w:t>Bericht «BESCHREIBUNG»</w:t></w:document>")
                                                                  End Using
                                                              End Using
                                                          End Sub, "Rundgangsbericht_*.docx",
                                 Function(zip) New IO.StreamReader(zip.GetEntry("word/document.xml").Open()).ReadToEnd())
        Assert.Contains("Bericht Runde 2<", text)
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
