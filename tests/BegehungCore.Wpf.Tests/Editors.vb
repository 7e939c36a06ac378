Imports Begehung.Core
Imports Xunit

''' <summary>BG9: the list editors of an element page (ucTaetigkeiten, ucMessungen, ucArbeitsmittel, ucElementBewertung,
''' ucMassnahmeNErsatz) driven through their view models as the bound grids drive them: a committed row saves at once.</summary>
<Collection("bgh")>
Public Class EditorTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    ''' <summary>A section of round 1 and an element in it.</summary>
    Friend Shared Function Section(db As BghDatabase, ByRef element As Guid) As Guid
        Dim ab = DBLayer.InsertRundgangAbschnitt(db.Rg(0), "", Today)
        element = DBLayer.InsertElementHist(db.Ds, db.Rg(0), Guid.Empty, "49", Guid.NewGuid.ToString, DBLayer.RGElementType.RKVElem, 1, "")
        Return ab
    End Function

    Private Function Lookup(subBereich As String, value As String, Optional name As String = "1") As Guid
        DBLayer.InsertLookupValue(db.Ds, "Begehung", subBereich, name, value, "", "", "1")
        Return DBLayer.SelectLookupValues(db.Ds, "Begehung", subBereich).Select("VALUE_STR = '" & value & "'")(0)("ID")
    End Function

    <Fact>
    Public Sub ActivitiesAndReadingsAreSavedOnCommitAndReadWithTheirTexts()
        Dim taet = Lookup("Taetigkeiten", "Leiter steigen"), lux = Lookup("Einheiten", "lx")
        Dim el As Guid, ab = Section(db, el)
        Dim tv As New TaetigkeitenViewModel(ab, "") With {.ElementHistID = el}
        Dim t = tv.TaetigkeitenListe.AddNew()
        t("Taetigkeit") = taet
        t.EndEdit()
        Dim mv As New MessungenViewModel(ab, "") With {.ElementHistID = el}
        Dim m = mv.Messungen.AddNew()
        m("messw") = "480"
        m("Einheit") = lux
        m.EndEdit()
        Assert.Equal("Leiter steigen", New TaetigkeitenViewModel(ab, "") With {.ElementHistID = el}.TaetigkeitenListe(0)("Taetigkeit_Text"))
        Dim again = New MessungenViewModel(ab, "") With {.ElementHistID = el}.Messungen(0)
        Assert.Equal({"480", "lx"}, {again("messw"), again("Einheit_Text")})
    End Sub

    ''' <summary>UpdateArbeitsmittel took the equipment kind AM as Integer, a lookup Guid, so every change threw.</summary>
    <Fact>
    Public Sub WorkEquipmentIsAddedChangedAndDeleted()
        Dim leiter = Lookup("Arbeitsmittel", "Leiter")
        Dim el As Guid
        Section(db, el)
        Dim vm As New ArbeitsmittelViewModel(Guid.Empty, "") With {.ElementHistID = el}
        Dim r = vm.ArbeitsmittelListe.AddNew()
        r("NAME") = "Stehleiter"
        r("AM") = leiter
        r.EndEdit()
        Dim again As New ArbeitsmittelViewModel(Guid.Empty, "") With {.ElementHistID = el}
        Assert.Equal({"Stehleiter", "1", "Leiter"}, {again.ArbeitsmittelListe(0)("NAME"), again.ArbeitsmittelListe(0)("AMOUNT"), again.ArbeitsmittelListe(0)("AM_Text")})
        again.ArbeitsmittelListe(0)("AMOUNT") = "3"
        again.ArbeitsmittelListe(0).EndEdit()
        Assert.Equal("3", db.Scalar("SELECT AMOUNT FROM BGH.RG_ABSCHN_ARBEITSMITTEL WHERE RG_EL_HIST_ID = @p0", el))
        again.ArbeitsmittelListe(0).Delete()
        Assert.Equal(0, New ArbeitsmittelViewModel(Guid.Empty, "") With {.ElementHistID = el}.ArbeitsmittelListe.Count)
    End Sub

    <Fact>
    Public Sub NoRatingOpensMeasuresWhichAreSavedWithTheFirstStatus()
        Dim offen = Lookup("Stati", "offen")
        Dim el As Guid, ab = Section(db, el)
        Dim vm As New ElementBewertungViewModel(ab, "") With {.ElementHistID = el}
        Assert.False(vm.CommandAddMassnahme.CanExecute(Nothing))
        vm.Pruef_Nein = True
        vm.CommandAddMassnahme.Execute(Nothing)
        Dim again As New ElementBewertungViewModel(ab, "") With {.ElementHistID = el}
        Assert.True(again.Pruef_Nein)
        Assert.False(again.Pruef_Ja)
        Assert.Equal(offen.ToString, again.Massnahmen(0)("Status"))
    End Sub

    <Fact>
    Public Sub ReplacementMeasureIsChosenAndWrittenBack()
        Lookup("Stati", "offen")
        Dim zurueck = Lookup("Stati", "zurueckgestellt", "3")
        Dim umgesetzt = Lookup("Stati", "umgesetzt", "4")
        Dim el As Guid, ab = Section(db, el)
        Dim vm As New MassnahmenViewModel(ab, "") With {.ElementHistID = el}
        For Each mn In {"Handlauf montieren", "Absperren"}
            vm.CommandNew.Execute(Nothing)
            vm.MassnahmeDaten("mn1") = mn
            vm.MassnahmeDaten.EndEdit()
        Next
        Dim ersatz As New MassnahmenErsatzViewModel(ab, vm)
        Assert.Equal(1, ersatz.MassnahmenVM.MassnahmeCount)
        Dim closed As DialogResult
        AddHandler ersatz.CloseView, Sub(res) closed = res
        ersatz.CommandOK.Execute(Nothing)
        vm.MassnahmeDaten.EndEdit()
        Assert.Equal(DialogResult.OK, closed)
        Assert.Equal(umgesetzt.ToString, db.Scalar("SELECT Status FROM BGH.RG_ABSCHN_MASSNAHMEN WHERE mn1 = 'Absperren' AND RG_EL_HIST_ID = @p0", el))
        Assert.Equal(db.Scalar("SELECT ID FROM BGH.RG_ABSCHN_MASSNAHMEN WHERE mn1 = 'Handlauf montieren' AND RG_EL_HIST_ID = @p0", el),
                     db.Scalar("SELECT ErsatzmassnahmeUID FROM BGH.RG_ABSCHN_MASSNAHMEN WHERE mn1 = 'Absperren' AND RG_EL_HIST_ID = @p0", el))
        ' With the only other measure put back, the choice offers one blank measure.
        vm.Massnahmen.Table.Select("mn1 = 'Handlauf montieren'")(0)("Status") = zurueck
        Dim blank = New MassnahmenErsatzViewModel(ab, vm).MassnahmenVM
        Assert.Equal(1, blank.MassnahmeCount)
        Assert.True(IsDBNull(blank.MassnahmeDaten("mn1")))
    End Sub

    ''' <summary>ucGeraete and ucStoffe accepted an edit of the device data without writing it.</summary>
    <Fact>
    Public Sub DeviceDataEditsAreWritten()
        Dim dev = DBLayer.InsertElementHist(db.Ds, db.Rg(2), Guid.Empty, "DOX", "A1-2", DBLayer.RGElementType.DOXElem, 1, "")
        DBLayer.InsertElementHistData(db.Ds, dev, "HERSTELLER", "Hersteller", "Viessmann", db.Rg(2))
        DBLayer.InsertElementHistData(db.Ds, dev, "TYP", "Typ", "Vitodens", db.Rg(2))
        Dim geraete As New GeraeteViewModel("") With {.ElementHistID = dev}
        geraete.GeraeteDaten("HERSTELLER") = "Buderus"
        Dim stoffe As New StoffeViewModel("") With {.ElementHistID = dev}
        stoffe.GeraeteDaten("TYP") = "Logamax"
        Assert.Equal({"Buderus", "Logamax"}, {DBLayer.SelectElementDaten(Of String)(db.Ds, dev, "HERSTELLER"), DBLayer.SelectElementDaten(Of String)(db.Ds, dev, "TYP")})
    End Sub
End Class
