Imports Begehung.Core
Imports Xunit

''' <summary>BG9: the editors' view models as the element pages drive them (below the window).</summary>
<Collection("bgh")>
Public Class EditorTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    Private Function Section(ByRef element As Guid) As Guid
        Dim ab = DBLayer.InsertRundgangAbschnitt(db.Rg(0), "", Today)
        Dim room = DBLayer.InsertElementHist(db.Ds, db.Rg(0), Guid.Empty, "49", "100001-001-01-001", DBLayer.RGElementType.RKVElem, 1, "/Content/ElementBeurteilungPraeventiv.xaml")
        element = DBLayer.InsertElementHist(db.Ds, db.Rg(0), room, "49", "100001-001-01-001-x", DBLayer.RGElementType.RKVElem, 1, "")
        Return ab
    End Function

    <Fact>
    Public Sub MeasuresAreAddedSavedAndStepped()
        DBLayer.InsertLookupValue(db.Ds, "Begehung", "Stati", "Status", "offen", "", "", "1")
        Dim el As Guid
        Dim vm As New MassnahmenViewModel(Section(el), "")
        vm.ElementHistID = el
        vm.CommandNew.Execute(Nothing)
        vm.MassnahmeDaten("mn1") = "Handlauf montieren"
        vm.MassnahmeDaten.EndEdit()
        vm.CommandNew.Execute(Nothing)
        vm.MassnahmeDaten("mn1") = "Licht tauschen"
        vm.MassnahmeDaten.EndEdit()
        Assert.Equal(2L, CLng(db.Scalar("SELECT COUNT(*) FROM BGH.RG_ABSCHN_MASSNAHMEN WHERE RG_EL_HIST_ID = @p0", el)))
        Dim again As New MassnahmenViewModel(vm.MassnahmeDaten("RG_ABSCHN_ID"), "")
        again.ElementHistID = el
        Assert.Equal(2, again.MassnahmeCount)
        Assert.False(again.CommandPrev.CanExecute(Nothing))
        again.CommandNext.Execute(Nothing)
        Assert.Equal(2, again.ActualMassnahmeIndex)
    End Sub

    ''' <summary>A new room-data row was inserted without its element and section, so it was never read again.</summary>
    <Fact>
    Public Sub RoomDataIsSavedOnEditAndMarkedRated()
        Dim el As Guid
        Dim ab = Section(el)
        Dim vm As New RaumdatenViewModel(ab, "")
        vm.ElementHistID = el
        vm.Raumdaten("Bezeichnung") = "Besprechung"
        vm.CommandBewertet.Execute(Nothing)
        Dim again As New RaumdatenViewModel(ab, "")
        again.ElementHistID = el
        Assert.Equal("Besprechung", again.Raumdaten("Bezeichnung"))
        Assert.False(IsDBNull(again.Raumdaten("Bewertet")))
    End Sub

    ''' <summary>An element whose room data lies in another section left the previous element's row bound, so edits went to it.</summary>
    <Fact>
    Public Sub RoomDataOfAnotherSectionLeavesNoRowBound()
        Dim el As Guid, other As Guid
        Dim ab = Section(el), ab2 = Section(other)
        Dim elsewhere As New RaumdatenViewModel(ab2, "")
        elsewhere.ElementHistID = other
        elsewhere.Raumdaten("Bezeichnung") = "Lager"
        Dim vm As New RaumdatenViewModel(ab, "")
        vm.ElementHistID = el
        vm.ElementHistID = other
        Assert.Null(vm.Raumdaten)
    End Sub
End Class
