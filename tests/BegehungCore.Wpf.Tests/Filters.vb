Imports Begehung.Core
Imports Xunit

''' <summary>BG10: the round element filter (EditRGElements). EditRGElementsViewModel cannot be made under Mono (it holds
''' a WPF DataTemplateSelector): its commands' DBLayer calls run in their order.</summary>
<Collection("bgh")>
Public Class ElementFilterTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub FilterIsAddedListedRemovedAndTheRoundsElementsDeleted()
        Dim rg = DBLayer.InsertRundgang(db.Ds, "Filterrunde", 1)
        ' OnAddFilterRootElement with the floor picked, LoadFilters
        DBLayer.InsertRGElementFilter(db.Ds, rg, 4, 4, "100001-001-01", 49)
        Dim filters = DBLayer.SelectRGElementFilter(db.Ds, rg)
        Assert.Equal("100001-001-01", filters.Rows(0)("RKV_ID"))
        ' OnApplyFilter runs ApplyElementFilter and FillRaumdaten, tested with BG4 (BegehungCore.Tests); a room element and
        ' its data stand for their result here. LoadRGElements then reads both.
        Dim el = DBLayer.InsertElementHist(db.Ds, rg, Guid.Empty, "49", "100001-001-01-001", DBLayer.RGElementType.RKVElem, 1, "")
        DBLayer.InsertElementHistData(db.Ds, el, "NUTZUNG", "Nutzung", "Buero", rg)
        Assert.Equal("100001-001-01-001", DBLayer.SelectElementHistorie(db.Ds, rg).Rows(0)("EL_ID"))
        Assert.Equal("Buero", DBLayer.SelectElementDatenHistorie(db.Ds, rg).Rows(0)("EL_DATEN_WERT"))
        ' OnRemoveFilterElement, OnDeleteRGElements
        DBLayer.DeleteRGElementFilter(db.Ds, filters.Rows(0)("ID"))
        Assert.Empty(DBLayer.SelectRGElementFilter(db.Ds, rg).Rows)
        DBLayer.DeleteRGElemente(db.Ds, rg)
        Assert.Empty(DBLayer.SelectElementHistorie(db.Ds, rg).Rows)
    End Sub
End Class

''' <summary>BG10: the lookup combo and its window (LookupComboBox.LoadData, LookupWindow: "+" button, edit, delete, then
''' SaveChanges per row state). Both are WPF controls, so their DBLayer calls run in their order.</summary>
<Collection("bgh")>
Public Class LookupTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    Private Function Values() As String()
        Return DBLayer.SelectLookupValues(db.Ds, "Begehung", "Gewerke", "ID, VALUE_STR as WERT, VALUE_SORT").Rows.Cast(Of DataRow).Select(Function(r) r("WERT").ToString).OrderBy(Function(v) v).ToArray()
    End Function

    <Fact>
    Public Sub LookupValuesAreAddedEditedAndDeletedFromTheWindow()
        Dim a = Guid.NewGuid, b = Guid.NewGuid
        DBLayer.InsertLookupValue(db.Ds, "Begehung", "Gewerke", "Elektro", "Elektro", a, "1")
        DBLayer.InsertLookupValue(db.Ds, "Begehung", "Gewerke", "HKLS", "HKLS", b, "2")
        Assert.Equal({"Elektro", "HKLS"}, Values())
        DBLayer.UpdateLookupValue(db.Ds, a, "Elektrik", "Elektrik", False, "1")
        DBLayer.UpdateLookupValue(db.Ds, b, "HKLS", "HKLS", True, "2")
        Assert.Equal({"Elektrik"}, Values())
    End Sub
End Class

''' <summary>BG10: assigning equipment of a list to a round (RGAssignments, a WPF window: its load and cmdOK_Click's calls).</summary>
<Collection("bgh")>
Public Class AssignmentTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub TickedEquipmentIsStoredOnTheRoundAndTickedOnReopen()
        Dim rg = DBLayer.InsertRundgang(db.Ds, "Anlagenrunde", 1)
        Dim list = DBLayer.SelectAnlagenliste(db.Ds, "Anlagen")
        Assert.Equal("Anlage", list.Columns("HID").Caption)
        Dim hid = list.Rows(0)("HID").ToString
        Assert.NotEqual(CInt(TORTERIO.Types.RGSTATI.FREIGEGEBEN), CInt(DBLayer.SelectRundgang(db.Ds, rg).Rows(0)("STATUSNUM")))
        DBLayer.DeleteElementDatenMulti(db.Ds, rg, "HID")
        DBLayer.InsertElementHistData(db.Ds, rg, "HID_0", "HID", hid, rg)
        Assert.Equal({hid}, DBLayer.SelectElementDatenMulti(db.Ds, rg, "HID").Rows.Cast(Of DataRow).Select(Function(r) r("EL_DATEN_WERT").ToString).ToArray())
    End Sub
End Class
