Imports Begehung.Core
Imports Xunit

''' <summary>BG11: the DBLayer calls behind the screens, against the stand-in database.</summary>
<Collection("bgh")>
Public Class DBLayerTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub RoundIsCreatedChangedAndRead()
        Dim rg = DBLayer.InsertRundgang(db.Ds, "Neue Runde", 2)
        DBLayer.UpdateRundgangBeschreibung(db.Ds, rg, "lang", 1)
        DBLayer.UpdateRundgangStatus(db.Ds, rg, DBLayer.RGStates.ElementsAdded, 1)
        Dim row = DBLayer.SelectRundgang(db.Ds, rg).Rows(0)
        Assert.Equal("Neue Runde", row("BESCHREIBUNG"))
        Assert.Equal("lang", row("BESCHREIBUNG_LANG"))
        Assert.Equal(20, CInt(row("STATUSNUM")))
    End Sub
End Class

<Collection("bgh")>
Public Class DBLayerElementTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub ElementHistoryDataIsWrittenChangedDeletedAndRestored()
        Dim rg = DBLayer.InsertRundgang(db.Ds, "Elemente", 1)
        Dim el = DBLayer.InsertElementHist(db.Ds, rg, Guid.Empty, "49", "100001-001-01-001", DBLayer.RGElementType.RKVElem, 1, "/Content/ElementBeurteilung.xaml")
        DBLayer.InsertElementHistData(db.Ds, el, "NAME", "Name", "Buero", rg)
        DBLayer.UpdateElementDaten(db.Ds, el, "NAME", "Buero neu")
        DBLayer.UpdateElementDaten(db.Ds, el, "BEMERKUNG", "feucht")
        Assert.Equal("Buero neu", DBLayer.SelectElementDaten(Of String)(db.Ds, el, "NAME"))
        Assert.Equal("feucht", DBLayer.SelectElementDaten(Of String)(db.Ds, el, "BEMERKUNG"))
        DBLayer.DeleteRGElement(db.Ds, el)
        Assert.Equal(1, CInt(db.Scalar("SELECT IS_DELETED FROM BGH.RG_ELEMENTE_HISTORIE WHERE RG_EL_HIST_ID = @p0", el)))
        DBLayer.RestoreRGElement(db.Ds, el)
        Assert.Equal(0, CInt(db.Scalar("SELECT IS_DELETED FROM BGH.RG_ELEMENTE_HISTORIE WHERE RG_EL_HIST_ID = @p0", el)))
        Assert.Equal(rg, DBLayer.SelectRG_IDFromElement(db.Ds, el))
    End Sub

    ''' <summary>UpdateImage wrote column IMAGEDATA, which the image table does not have (DATA).</summary>
    <Fact>
    Public Sub ImageDataIsReplaced()
        Dim id = Guid.NewGuid
        db.Ds.ExcecuteNonQuery("INSERT INTO BGH.RG_IMAGES (ID, RG_ID, NAME, EXT, DATA) VALUES (@p0, @p1, 'a', '.png', @p2)",
            db.Ds.GetNewParameter("@p0", id), db.Ds.GetNewParameter("@p1", db.Rg(0)), db.Ds.GetNewParameter("@p2", New Byte() {1, 2}))
        ' Through reflection: Mono resolves a direct call by comparing all UpdateImage overloads, and two take WPF's BitmapImage.
        GetType(DBLayer).GetMethods().First(Function(m) m.Name = "UpdateImage" AndAlso TakesBytes(m)).Invoke(Nothing, {db.Ds, id, "b", ".jpg", New Byte() {7, 8, 9}})
        Assert.Equal(New Byte() {7, 8, 9}, CType(db.Scalar("SELECT DATA FROM BGH.RG_IMAGES WHERE ID = @p0", id), Byte()))
        Assert.Equal("b", db.Scalar("SELECT NAME FROM BGH.RG_IMAGES WHERE ID = @p0", id))
    End Sub

    Private Shared Function TakesBytes(m As Reflection.MethodInfo) As Boolean
        Try
            Return m.GetParameters().Last().ParameterType Is GetType(Byte())
        Catch ex As IO.FileNotFoundException
            Return False
        End Try
    End Function

    <Fact>
    Public Sub DoxFilterIsAddedListedAndRemoved()
        db.Ds.ExcecuteNonQuery("INSERT INTO TORTERIO_DOX.PIDX (UID, HID, NAME) VALUES (NEWID(), 'A1-7', 'Feuerloescher')")
        DBLayer.InsertRGElementFilterDOX(db.Ds, db.Rg(0), "A1-7", Guid.NewGuid)
        Dim t = DBLayer.SelectRGElementFilterDOX(db.Ds, db.Rg(0))
        Assert.Equal("Feuerloescher", t.Select("HID = 'A1-7'")(0)("NAME"))
        DBLayer.DeleteRGElementFilterDOX(db.Ds, "A1-7", db.Rg(0))
        Assert.Empty(DBLayer.SelectRGElementFilterDOX(db.Ds, db.Rg(0)).Select("HID = 'A1-7'"))
    End Sub

    <Fact>
    Public Sub LookupValuesAreAddedAndChanged()
        DBLayer.InsertLookupValue(db.Ds, "Begehung", "Stati", "Status", "offen", "", "", "1")
        Dim row = DBLayer.SelectLookupValues(db.Ds, "Begehung", "Stati").Rows(0)
        DBLayer.UpdateLookupValue(db.Ds, row("ID"), "erledigt", "")
        Assert.Equal("erledigt", DBLayer.SelectLookupValues(db.Ds, "Begehung", "Stati").Rows(0)("VALUE_STR"))
    End Sub

    ''' <summary>A cost of -1 means no cost: the update stores it as NULL, as the insert does.</summary>
    <Fact>
    Public Sub RatingCostIsClearedByUpdate()
        Dim el = Guid.NewGuid
        DBLayer.InsertElementBewertung(db.Ds, el, 1, "Riss", 150, "2", "Nord", "Mauerwerk", "", "", Guid.Empty)
        DBLayer.UpdateElementBewertung(db.Ds, el, 1, "Riss", -1, "2", "Nord", "Mauerwerk", "", "")
        Assert.Equal(DBNull.Value, db.Scalar("SELECT KOSTEN FROM BGH.RG_ELEMENTE_BEWERTUNG WHERE RG_EL_HIST_ID = @p0", el))
    End Sub

    ''' <summary>A new level was inserted without its scale id, so it was never listed for its scale.</summary>
    <Fact>
    Public Sub NewScaleLevelIsListedForItsScale()
        Dim scale = DBLayer.InsertUpdateEvalScale(db.Ds, Nothing, "Dringlichkeit")
        Dim level = DBLayer.InsertUpdateEvalScalePart(db.Ds, scale, Nothing, "sofort", "S", "1", "1")
        DBLayer.InsertUpdateEvalScalePart(db.Ds, scale, level, "sofort beheben", "S", "1", "1")
        Dim parts = DBLayer.SelectEvalScaleParts(db.Ds, scale)
        Assert.Equal({level.ToString, "sofort beheben"}, {parts.Rows(0)("RG_BEWERTUNGSART_SKALA_ID").ToString, parts.Rows(0)("NAME")})
    End Sub
End Class
