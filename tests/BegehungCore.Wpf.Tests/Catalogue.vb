Imports Begehung.Core
Imports Xunit

''' <summary>BG10: the check catalogue configuration (KatalogConfig). KatalogConfigViewModel loads its checks with
''' ModernMain.UserID, a member of the WPF window, so under Mono its commands' DBLayer calls run in their order.</summary>
<Collection("bgh")>
Public Class CatalogueTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub CheckIsCreatedAssignedUnassignedAndDeleted()
        db.Ds.ExcecuteNonQuery("INSERT INTO BGH.RG_BEWERTUNGSART (RG_BEWERTUNGSART_ID, NAME) VALUES (7, 'Ampel'); " &
            "INSERT INTO BGH.RG_TYP_PRUEFUNGEN_ARTEN (ID, NAME, SORT) VALUES (NEWID(), 'Sicherheit', '1'); " &
            "INSERT INTO BGH.RG_PRUEF_ELEMENTE (RG_BEWERTUNGSART_ID, BEW_ELEMENT_SOURCE, BEW_ELEMENT_ID, NAME) VALUES (7, 'FLNUTZ', '12', 'Buero')")
        ' New: LoadPruefungssarten, LoadBewertungsarten, LoadBewertungsElemente, LoadPruefungen
        Dim art = DBLayer.SelectPruefungsarten(db.Ds).Rows(0)("ID")
        Dim bewart = CInt(DBLayer.SelectEvalScale(db.Ds).Select("NAME = 'Ampel'")(0)("RG_BEWERTUNGSART_ID"))
        Dim el = DBLayer.SelectBewertungselemente(db.Ds, bewart).Rows(0)
        Dim checks = DBLayer.SelectHauptkatalogByArt(db.Ds, art, 1)
        ' CreatePruefungCommand, then OnSave on the added row
        Dim row = checks.DefaultView.AddNew()
        row("ART") = art
        row("NAME") = "Neue Prüfung"
        row("IS_ASSIGNED") = False
        checks.Rows.Add(row.Row)
        row("ID") = DBLayer.SaveHauptKatalog(db.Ds, row.Row)
        Assert.Equal("Neue Prüfung", DBLayer.SelectHauptkatalogByArt(db.Ds, art, 1).Rows(0)("NAME"))
        ' AssignPruefungCommand, UnAssignPruefungCommand, SetDeletedCommand (enabled only when unassigned)
        DBLayer.AssignPruefung(db.Ds, el("BEW_ELEMENT_SOURCE").ToString, el("BEW_ELEMENT_ID").ToString, bewart, row("ID"))
        Assert.Equal(row("ID"), DBLayer.SelectAssignedPruefungen(db.Ds, "FLNUTZ", "12", bewart).Rows(0)("RG_PRUEFUNG_ID"))
        Assert.True(DBLayer.IsPruefungAssigned(db.Ds, row("ID")))
        DBLayer.UnAssignPruefung(db.Ds, "FLNUTZ", "12", bewart, row("ID"))
        Assert.False(DBLayer.IsPruefungAssigned(db.Ds, row("ID")))
        checks.AcceptChanges()
        row("IsDeleted") = True
        DBLayer.SaveHauptKatalog(db.Ds, row.Row)
        Assert.Empty(DBLayer.SelectHauptkatalogByArt(db.Ds, art, 1).Rows)
    End Sub

    ''' <summary>BG9: the checks of an element (ucBewertung): a catalogue check assigned to the element's rating source is
    ''' listed, ticked "no" in the grid, saved and read back.</summary>
    <Fact>
    Public Sub ElementChecksAreListedFromTheCatalogueAndSavedOnEdit()
        Dim art = Guid.NewGuid, check = Guid.NewGuid
        db.Ds.ExcecuteNonQuery("INSERT INTO BGH.RG_TYP_PRUEFUNGEN_HAUPTKATALOG (ID, NAME, ART, SORT) VALUES (@p0, 'Fluchtweg frei', @p1, '1'); " &
            "INSERT INTO BGH.RG_TYP_PRUEFUNGEN_ASSIGNS (RG_BEWERTUNGSART_ID, BEW_ELEMENT_SOURCE, BEW_ELEMENT_ID, RG_PRUEFUNG_ID) VALUES (1, 'FLNUTZ', '12', @p0)",
            db.Ds.GetNewParameter("@p0", check), db.Ds.GetNewParameter("@p1", art))
        Dim el As Guid, ab = EditorTests.Section(db, el)
        DBLayer.InsertElementHistData(db.Ds, el, "BEW_ELEMENT_SOURCE", "BEW_ELEMENT_SOURCE", "FLNUTZ", db.Rg(0))
        DBLayer.InsertElementHistData(db.Ds, el, "BEW_ELEMENT_ID", "BEW_ELEMENT_ID", "12", db.Rg(0))
        Dim vm As New BewertungViewModel(db.Rg(0), ab, "", art, 1) With {.ElementHistID = el}
        Assert.Equal("Fluchtweg frei", vm.Pruefungen(0)("NAME"))
        vm.Pruefungen(0)("NEIN") = 1
        vm.Pruefungen(0).EndEdit()
        Dim again As New BewertungViewModel(db.Rg(0), ab, "", art, 1) With {.ElementHistID = el}
        Assert.Equal(1, CInt(again.Pruefungen(0)("NEIN")))
    End Sub
End Class

''' <summary>BG10: template configuration (TemplateConfig). Its view model and tree nodes are WPF types, so
''' CommandChangeAssignType's calls run in their order: the node's kind of assignment is stored, read back
''' (TemplateConfigTreeNode.LoadAssignType) and, as "sub tree", removed.</summary>
<Collection("bgh")>
Public Class TemplateConfigTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub AssignTypeOfATemplateNodeIsChangedAndRemoved()
        DBLayer.InsertTemplateAssign(db.Ds, 2, "A1", 100, "Anlagen", Guid.NewGuid.ToString)
        DBLayer.InsertTemplateAssign(db.Ds, 2, "A1", 120, "Anlagen", Guid.NewGuid.ToString)
        Assert.Equal({120}, DBLayer.SelectTemplateAssign(db.Ds, 2, "A1").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("XID"))).ToArray())
        DBLayer.DeleteTemplateAssign(db.Ds, 2, "A1")
        Assert.Empty(DBLayer.SelectTemplateAssign(db.Ds, 2, "A1").Rows)
    End Sub

    ''' <summary>CommandNewSkalaText adds a text row for the node and the chosen scale part; the row change saves it
    ''' (SaveSkalaTable); CommandDeleteSkalaText removes it.</summary>
    <Fact>
    Public Sub ScaleTextOfANodeIsAddedSavedAndDeleted()
        db.Ds.ExcecuteNonQuery("INSERT INTO BGH.RG_BEWERTUNGSART_SKALA (RG_BEWERTUNGSART_SKALA_ID, RG_BEWERTUNGSART_ID, NAME, KZ) VALUES (21, 2, 'dringend', 'D')")
        Dim texts = TORTERIO.BLL.FMBegehung.SelectSkalaText(db.Ds, 2, "A1-1", Nothing)
        Dim row = texts.NewRow()
        row("RG_BEWERTUNGSART_SKALA_ID") = 21
        row("RG_BEWERTUNGSART_ID") = 2
        row("NAME") = "dringend"
        row("Text") = ""
        row("HID") = "A1-1"
        texts.Rows.Add(row)
        DBLayer.InsertUpdateElementTextsForLookup(db.Ds, row)
        row("Text") = "Sofort sperren"
        DBLayer.InsertUpdateElementTextsForLookup(db.Ds, row)
        Dim again = TORTERIO.BLL.FMBegehung.SelectSkalaText(db.Ds, 2, "A1-1", Nothing)
        Assert.Equal({"dringend", "Sofort sperren"}, {again.Rows(0)("NAME").ToString, again.Rows(0)("Text").ToString})
        TORTERIO.BLL.FMBegehung.DeleteSkalaText(db.Ds, row("ID").ToString)
        Assert.Empty(TORTERIO.BLL.FMBegehung.SelectSkalaText(db.Ds, 2, "A1-1", Nothing).Rows)
    End Sub
End Class
