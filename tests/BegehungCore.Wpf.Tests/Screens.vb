Imports Begehung.Core
Imports Xunit

''' <summary>BG2 and the round header of BG9.</summary>
<Collection("bgh")>
Public Class RoundHeaderTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    ''' <summary>FNewRG cannot be made under Mono (its designer creates the WPF LookupComboBox lcbArt): its type list and
    ''' lcbArt's kinds of that type are read as they load them (FNewRG_Load, LoadRundgangsarten, LookupComboBox.LoadData).</summary>
    <Fact>
    Public Sub NewRoundDialogOffersTypesAndTheKindsOfTheChosenType()
        Dim typ = CInt(DBLayer.SelectRundgangArten(db.Ds).Rows(0)("RG_TYP_ID"))
        DBLayer.InsertLookupValue(db.Ds, "Rundgangsart", typ.ToString, "Art", "Brandschau", "", "", "1")
        DBLayer.InsertLookupValue(db.Ds, "Rundgangsart", (typ + 100).ToString, "Art", "Fremd", "", "", "1")
        Dim kinds = DBLayer.SelectLookupValues(db.Ds, "Rundgangsart", typ.ToString, "ID, VALUE_STR as WERT")
        Assert.Equal({"Brandschau"}, kinds.Rows.Cast(Of DataRow).Select(Function(r) r("WERT").ToString).ToArray())
        Assert.IsType(Of Guid)(kinds.Rows(0)("ID"))
    End Sub

    ''' <summary>MainWindowViewModel cannot be made under Mono (RundgangBase holds a WPF collection view): its OnSave calls in order,
    ''' twice, as each setter saves, then its constructor's read of the kind.</summary>
    <Fact>
    Public Sub HeaderDescriptionAndKindAreSavedOnChange()
        Dim art = Guid.NewGuid
        For i = 1 To 2
            DBLayer.UpdateRundgangBeschreibung(db.Ds, db.Rg(1), "Nordtrakt", 0)
            If DBLayer.SelectElementDaten(Of Object)(db.Ds, db.Rg(1), "ART") IsNot Nothing Then
                DBLayer.UpdateElementDaten(db.Ds, db.Rg(1), "ART", art.ToString)
            Else
                DBLayer.InsertElementHistData(db.Ds, db.Rg(1), "ART", "Art der Evaluierung", art.ToString, db.Rg(1))
            End If
        Next
        Assert.Equal("Nordtrakt", DBLayer.SelectRundgang(db.Ds, db.Rg(1)).Rows(0)("BESCHREIBUNG_LANG"))
        Assert.Equal(art, DBLayer.SelectRundgangart(db.Ds, db.Rg(1)))
        Assert.Equal(1L, CLng(db.Scalar("SELECT COUNT(*) FROM BGH.RG_ELEMENTE_HISTORIE_DATEN WHERE RG_EL_HIST_ID = @p0 AND EL_DATEN_NAME = 'ART'", db.Rg(1))))
    End Sub
End Class

''' <summary>BG9: the HT finding of a round (RundgangHTBefundung). Its view model takes the round (RundgangBase holds a WPF
''' collection view), so its loads and OnSave's calls run in their order.</summary>
<Collection("bgh")>
Public Class HTFindingTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub NotesFindingDatesAndHistoryAreSavedAndRead()
        Dim rg = DBLayer.InsertRundgang(db.Ds, "HT-Befundung", 1)
        Dim befund = DBLayer.SelectRundgangBefund(db.Ds, rg).Rows(0)
        Dim notes = DBLayer.SelectRundgangHinweise(db.Ds, rg)
        Assert.Empty(notes.Rows)
        ' OnSave: a new note, the dates, the finding, the proposed next year, a user history row
        Dim id = DBLayer.InsertRundgangHinweis(db.Ds, rg, "Dach pruefen", "Huber")
        DBLayer.UpdateRundgangDatum(db.Ds, rg, #3/1/2026#, DBNull.Value, DBNull.Value, 0)
        befund("BEURTEILUNG_B") = True
        befund("EBLATT_B") = "Risse"
        DBLayer.UpdateRundgangBefund(db.Ds, befund)
        DBLayer.InsertElementHistData(db.Ds, rg, "NEXT_PRUEF", "Nächste Prüfung", "2026", rg)
        DBLayer.InsertObjektHistorieUser(db.Ds, rg, "2019", "2020", "Sanierung")
        ' a second OnSave: the note is changed
        DBLayer.UpdateRundgangHinweis(db.Ds, id, "Dach und Rinne pruefen", "Huber")
        Assert.Equal("Dach und Rinne pruefen", DBLayer.SelectRundgangHinweise(db.Ds, rg).Rows(0)("HINWEIS"))
        Assert.Equal(#3/1/2026#, DBLayer.SelectRundgang(db.Ds, rg).Rows(0)("BEGINN_DT"))
        Dim again = DBLayer.SelectRundgangBefund(db.Ds, rg).Rows(0)
        Assert.Equal({True, False}, {CBool(again("BEURTEILUNG_B")), CBool(again("BEURTEILUNG_A"))})
        Assert.Equal("Risse", again("EBLATT_B"))
        Assert.Equal("Sanierung", DBLayer.SelectObjektHistorieUser(db.Ds, rg).Rows(0)("EREIGNIS"))
        DBLayer.DeleteRundgangHinweis(db.Ds, id)
        Assert.Empty(DBLayer.SelectRundgangHinweise(db.Ds, rg).Rows)
    End Sub
End Class

''' <summary>BG9: the element assessment (ElementBeurteilung). ElementBeurteilungViewModel has WPF Visibility properties and
''' takes the element, so OnSave's calls for a ticked, changed and unticked defect, the remark and the rated flag run in order.</summary>
<Collection("bgh")>
Public Class ElementAssessmentTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub DefectIsRatedChangedAndRemovedAndTheElementMarkedRated()
        db.Ds.ExcecuteNonQuery("INSERT INTO BGH.RG_BEWERTUNGSART_SKALA (RG_BEWERTUNGSART_SKALA_ID, RG_BEWERTUNGSART_ID, NAME, KZ, SORT) VALUES (11, 1, 'leicht', 'A', '1'), (12, 1, 'schwer', 'B', '2')")
        Dim el As Guid
        EditorTests.Section(db, el)
        Dim rgTyp = CInt(DBLayer.SelectRundgang(db.Ds, db.Rg(0)).Rows(0)("RG_TYP_ID"))
        Dim skala = DBLayer.SelectEvalScaleParts(db.Ds, CInt(DBLayer.SelectRundgangArten(db.Ds, rgTyp).Rows(0)("RG_BEWERTUNGSART_ID")))
        Dim part = CInt(skala.Select("KZ='B'")(0)("RG_BEWERTUNGSART_SKALA_ID"))
        DBLayer.InsertElementBewertung(db.Ds, el, part, "Riss", -1, "2", "Nord", "Mauerwerk", "", "", Guid.Empty)
        DBLayer.UpdateElementBewertung(db.Ds, el, part, "Riss 2 cm", 150, "2", "Nord", "Mauerwerk", "", "")
        Dim sql = "SELECT b.*,s.kz FROM BGH.RG_ELEMENTE_BEWERTUNG as b inner join BGH.RG_BEWERTUNGSART_SKALA as s on b.RG_BEWERTUNGSART_SKALA_ID = s.RG_BEWERTUNGSART_SKALA_ID WHERE RG_EL_HIST_ID=@p0"
        Dim row = db.Ds.RunQuery(sql, db.Ds.GetNewParameter("@p0", el)).Rows(0)
        Assert.Equal({"B", "Riss 2 cm", "150"}, {row("kz").ToString, row("BEMERKUNG").ToString, row("KOSTEN").ToString})
        DBLayer.DeleteElementBewertung(db.Ds, el, part)
        Assert.Empty(db.Ds.RunQuery(sql, db.Ds.GetNewParameter("@p0", el)).Rows)
        DBLayer.InsertElementHistData(db.Ds, el, "BEMERKUNG", "Bemerkung", "saniert", db.Rg(0))
        DBLayer.SetElementBewertet(db.Ds, el)
        Assert.Equal("saniert", DBLayer.SelectElementDaten(Of String)(db.Ds, el, "BEMERKUNG"))
        Assert.True(CBool(db.Scalar("SELECT BEWERTET FROM BGH.RG_ELEMENTE_HISTORIE WHERE RG_EL_HIST_ID = @p0", el)))
    End Sub
End Class
