Imports Begehung.Core
Imports Xunit

''' <summary>BG9: findings of a round (ucPruefungen). PruefungenViewModel cannot be made under Mono (its constructors take the
''' round or element, whose base RundgangBase holds a WPF collection view): the calls of OnAdd/OnSave, onPasteData and OnDelete.</summary>
<Collection("bgh")>
Public Class FindingTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub FindingsAreAddedPastedListedAndDeleted()
        Dim rg = DBLayer.InsertRundgang(db.Ds, "Pruefrunde", 1)
        Dim dev = DBLayer.InsertElementHist(db.Ds, rg, Guid.Empty, "DOX", "A1-1", DBLayer.RGElementType.DOXElem, 1, "")
        Dim mt = {DBLayer.InsertElementHist(db.Ds, rg, dev, "DOX", "A1-1", DBLayer.RGElementType.DOXMT, 1, ""),
                  DBLayer.InsertElementHist(db.Ds, rg, dev, "DOX", "A1-1", DBLayer.RGElementType.DOXMT, 1, "")}
        For Each m In mt
            DBLayer.InsertElementHistData(db.Ds, m, "DEF_NAME", "Name", "Sichtpruefung", rg)
        Next
        DBLayer.InsertElementHistData(db.Ds, dev, "NAME", "Name", "Heizung", rg)
        Dim list = DBLayer.SelectPruefungenByRG(db.Ds, rg)
        For Each r As DataRow In list.Rows
            r("RG_EL_HIST_ID") = r("EL_ID")
            r("RG_EL_HIST_PID") = r("EL_PID")
        Next
        list.Rows(0)("Abweichung") = "Kessel undicht"
        DBLayer.SavePruefung(db.Ds, list.Rows(0))
        ' onPasteData onto the second finding, saved as the view saves a changed row
        list.Rows(1)("Abweichung") = list.Rows(0)("Abweichung").ToString
        DBLayer.SavePruefung(db.Ds, list.Rows(1))
        list = DBLayer.SelectPruefungenByRG(db.Ds, rg)
        Assert.Equal({"Kessel undicht", "Kessel undicht"}, list.Rows.Cast(Of DataRow).Select(Function(r) r("Abweichung").ToString).ToArray())
        Assert.Equal("Heizung", list.Rows(0)("ELEMENT_NAME"))
        DBLayer.DeletePruefung(db.Ds, list.Rows(0))
        Assert.Equal(1, DBLayer.SelectPruefungenByRG(db.Ds, rg).Select("Abweichung IS NOT NULL").Length)
    End Sub
End Class

''' <summary>BG9: the E-check record of a device (ucEPruef). EPruefViewModel takes the element (RundgangBase holds a WPF
''' collection view), so LoadData's and OnSave's calls run in their order.</summary>
<Collection("bgh")>
Public Class ECheckTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub ECheckIsStartedSavedOnEachChangeAndOffersItsTesters()
        Dim dev = DBLayer.InsertElementHist(db.Ds, db.Rg(2), Guid.Empty, "DOX", "A1-1", DBLayer.RGElementType.DOXElem, 1, "")
        db.Ds.ExcecuteNonQuery("INSERT INTO BGH.RG_FMS_PERSON (PNR, IDENT) VALUES ('P2', 'Huber Maria')")
        ' LoadData: no record yet, so a new row with today, electrical, operation and all checks off
        Dim t = DBLayer.SelectEPruefData(db.Ds, dev)
        Dim row = t.NewRow()
        row("PRUEF_DAT") = Now
        row("PRUEF_ART") = DOX.Framework.Core.ModuleLayers.WI.GePruefArt.Elektrisch
        row("PRUEF_GRUND") = DOX.Framework.Core.ModuleLayers.WI.GePruefGrund.Betrieb
        For Each col As DataColumn In t.Columns
            If col.DataType Is GetType(Boolean) Then row(col) = False
        Next
        t.Rows.Add(row)
        ' Two edits, each saved
        row("PRUEFER") = "P2;"
        DBLayer.SaveEPruef(db.Ds, row, dev)
        row("CHECK_STECKER") = True
        row("TEXT_MAENGEL") = ""
        DBLayer.SaveEPruef(db.Ds, row, dev)
        Dim again = DBLayer.SelectEPruefData(db.Ds, dev)
        Assert.Equal(1, again.Rows.Count)
        Assert.Equal({"P2", "True", "2", "1"}, {again.Rows(0)("PRUEFER").ToString, again.Rows(0)("CHECK_STECKER").ToString, again.Rows(0)("PRUEF_GRUND").ToString, again.Rows(0)("PRUEFER_DVERNR").ToString})
        Assert.Equal("Huber Maria", DBLayer.SelectEPruefQuickPruefer(db.Ds).Rows(0)("ident"))
    End Sub
End Class

''' <summary>BG9: images (ucImages). ImagesViewModel.LoadData tests its element's type (RundgangBase, which holds a WPF
''' collection view) and DBLayer reads and inserts pictures as WPF bitmaps, so only the remark and delete calls run here.</summary>
<Collection("bgh")>
Public Class ImageTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub ImageRemarkIsSavedAndTheImageDeleted()
        Dim id = Guid.NewGuid
        db.Ds.ExcecuteNonQuery("INSERT INTO BGH.RG_IMAGES (ID, RG_ID, NAME, EXT, DATA) VALUES (@p0, @p1, 'a', '.png', @p2)",
            db.Ds.GetNewParameter("@p0", id), db.Ds.GetNewParameter("@p1", db.Rg(0)), db.Ds.GetNewParameter("@p2", New Byte() {1}))
        DBLayer.UpdateImageBemerkung(db.Ds, id, "Riss im Putz")
        Assert.Equal("Riss im Putz", db.Scalar("SELECT BEMERKUNG FROM BGH.RG_IMAGES WHERE ID = @p0", id))
        DBLayer.DeleteImage(db.Ds, id)
        Assert.Equal(0L, CLng(db.Scalar("SELECT COUNT(*) FROM BGH.RG_IMAGES WHERE ID = @p0", id)))
    End Sub
End Class
