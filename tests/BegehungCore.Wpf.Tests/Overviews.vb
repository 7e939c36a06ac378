Imports Begehung.Core
Imports Xunit

''' <summary>BG9: the read-only pages of an element or round (ucGeraete, ucStoffe, ucMassnahmenUebersicht,
''' ucUebersichtPraeventiv) through their view models.</summary>
<Collection("bgh")>
Public Class OverviewTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub DeviceAndSubstancePagesShowTheElementsData()
        Dim dev = DBLayer.InsertElementHist(db.Ds, db.Rg(2), Guid.Empty, "DOX", "A1-1", DBLayer.RGElementType.DOXElem, 1, "")
        DBLayer.InsertElementHistData(db.Ds, dev, "HERSTELLER", "Hersteller", "Viessmann", db.Rg(2))
        Assert.Equal("Viessmann", New GeraeteViewModel("") With {.ElementHistID = dev}.GeraeteDaten("HERSTELLER"))
        Assert.Equal("Viessmann", New StoffeViewModel("") With {.ElementHistID = dev}.GeraeteDaten("HERSTELLER"))
    End Sub

    ''' <summary>A preventive round's room with a surface category whose check "no" has a measure; returns round, section, room.</summary>
    Private Function RoomWithMeasure() As Guid()
        Dim rg = DBLayer.InsertRundgang(db.Ds, "Praeventivrunde", 2)
        Dim ab = DBLayer.InsertRundgangAbschnitt(rg, "", Today)
        Dim room = DBLayer.InsertElementHist(db.Ds, rg, Guid.Empty, "49", "100001-001-01-002", DBLayer.RGElementType.RKVElem, 1, "")
        Dim kat = DBLayer.InsertElementHist(db.Ds, rg, room, "0", Guid.NewGuid.ToString, DBLayer.RGElementType.FLKat, 0, "")
        DBLayer.InsertElementHistData(db.Ds, kat, "NAME", "Name", "Boden", rg)
        Dim check = Guid.NewGuid, pruef = Guid.NewGuid
        db.Ds.ExcecuteNonQuery("INSERT INTO BGH.RG_TYP_PRUEFUNGEN_HAUPTKATALOG (ID, NAME) VALUES (@p0, 'Stolperstelle'); " &
            "INSERT INTO BGH.RG_ELEMENTE_PRUEFUNGEN (RG_PRUEF_ID, RG_EL_HIST_ID, RG_PRUEF_KATALOG_ID, NEIN) VALUES (@p2, @p1, @p0, 1); " &
            "INSERT INTO BGH.RG_ABSCHN_MASSNAHMEN (ID, RG_EL_HIST_ID, RG_ABSCHN_ID, RG_PRUEF_KATALOG_ID, mn1, IsDeleted) VALUES (NEWID(), @p1, @p3, @p0, 'Kante markieren', 'false')",
            db.Ds.GetNewParameter("@p0", check), db.Ds.GetNewParameter("@p1", kat), db.Ds.GetNewParameter("@p2", pruef), db.Ds.GetNewParameter("@p3", ab))
        Return {rg, ab, room}
    End Function

    <Fact>
    Public Sub MeasureOverviewListsTheMeasuresOfTheRoomsElements()
        Dim ids = RoomWithMeasure()
        Dim vm As New MassnahmenUebersichtViewModel(ids(1), "") With {.ElementHistID = ids(2)}
        Assert.Equal({"Boden", "Stolperstelle", "Kante markieren"}, {vm.Massnahmen(0)("Elementname"), vm.Massnahmen(0)("Pruefung"), vm.Massnahmen(0)("mn1")})
    End Sub

    <Fact>
    Public Sub PreventiveOverviewListsTheMeasuresOfTheRound()
        Dim ids = RoomWithMeasure()
        Dim all As New UebersichtPraeventivViewModel(ids(0), ids(1), "")
        all.LoadData()
        Assert.Equal({"Boden", "Stolperstelle", "Kante markieren"}, {all.Pruefungen(0)("Element"), all.Pruefungen(0)("Abweichung"), all.Pruefungen(0)("mn1")})
    End Sub
End Class

''' <summary>BG9: the maintenance list of a device (ucMTList). MTListViewModel.LoadData adds a column of WPF's Color, so its
''' reads and the date formatting run in their order.</summary>
<Collection("bgh")>
Public Class MTListTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub DefinitionsAreListedOnceWithTheirInstances()
        Dim dev = Guid.NewGuid, asg = Guid.NewGuid
        db.Ds.ExcecuteNonQuery("INSERT INTO BGH.RG_ELEMENTE_MT_INSLIST (INS_ID, ASSIGN_UID, NAME, INTERVALL, INS_STATE, INS_DATESTART, INS_DATEMT, INS_DATEREMIND, RG_EL_HIST_ID) VALUES " &
            "(1, @p1, 'Wartung', 1, 'Abgeschlossen', '20250101000000', '20250301000000', '20250201000000', @p0), (2, @p1, 'Wartung', 1, 'Offen', '20260101000000', '20260301000000', '20260201000000', @p0)",
            db.Ds.GetNewParameter("@p0", dev), db.Ds.GetNewParameter("@p1", asg))
        Dim defs = DBLayer.SelectMTDefinitions(db.Ds, dev)
        Assert.Equal(1, defs.Rows.Count)
        Dim inst = DBLayer.SelectMTInstances(db.Ds, dev, defs.Rows(0)("ASSIGN_UID"))
        Assert.Equal({"Offen", "Abgeschlossen"}, inst.Rows.Cast(Of DataRow).Select(Function(r) r("INS_STATE").ToString).ToArray())
        Assert.Equal("01.03.2026", TORTERIO.BLL.FMCommon.FromX14Date(inst.Rows(0)("INS_DATEMT")).ToString("dd.MM.yyyy"))
    End Sub

    ''' <summary>Clearing the selected definition, as the list does after a reload, threw in the setter.</summary>
    <Fact>
    Public Sub ClearedDefinitionShowsNoInstances()
        Dim vm As New MTListViewModel(Guid.Empty, "") With {.SelectedDefinition = Nothing}
        Assert.Null(vm.MTInstances)
    End Sub
End Class
