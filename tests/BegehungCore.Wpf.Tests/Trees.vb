Imports Begehung.Core
Imports Xunit

''' <summary>BG8: adding an element from the template tree (ElementTree.InsertElement, a WPF view that cannot be made under
''' Mono): its DBLayer calls for a DOX template dropped on a round of kind Bestand, in their order.</summary>
<Collection("bgh")>
Public Class ElementTreeTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub DoxTemplateBecomesAnElementWithTheTemplatesData()
        Dim rg = DBLayer.InsertRundgang(db.Ds, "Vorlagenrunde", 1)
        Dim ab = DBLayer.InsertRundgangAbschnitt(rg, "", Today)
        Dim templ = Guid.NewGuid, typ = Guid.NewGuid
        DBLayer.InsertElementHistData(db.Ds, templ, "HERSTELLER", "Hersteller", "Viessmann", Guid.Empty)
        Assert.Equal(ab, DBLayer.SelectAbschnittIDByRG_ID(db.Ds, rg))
        Dim el = DBLayer.InsertElementHist(db.Ds, rg, Guid.Empty, typ.ToString, Guid.NewGuid.ToString, DBLayer.RGElementType.DOXElem, 0, "", templ)
        DBLayer.InsertElementHistDataFromTemplate(db.Ds, el, templ)
        Assert.Equal("Viessmann", DBLayer.SelectElementDaten(Of String)(db.Ds, el, "HERSTELLER"))
        db.Ds.ExcecuteNonQuery("INSERT INTO BGH.RG_ElementsTemp_Pruefungen (TEMPLATE_UID, RG_ID, UID, ASSIGN_UID, MTGRUNDLAGE_NAME, DEF_NAME, INTERVALL_INT, INTERVALL) " &
            "VALUES (@p0, @p1, NEWID(), NEWID(), 'OENORM B1300', 'Sichtpruefung', 1, 'Jahr')", db.Ds.GetNewParameter("@p0", templ), db.Ds.GetNewParameter("@p1", rg))
        ' Bestand: each check of the template becomes a DOXMT child with its data
        For Each pr As DataRow In DBLayer.SelectTemplPruefungen(db.Ds, templ, rg).Rows
            Dim mt = DBLayer.InsertElementHist(db.Ds, rg, el, pr("UID").ToString, pr("ASSIGN_UID").ToString, DBLayer.RGElementType.DOXMT, 0, "/Content/ElementBeurteilungB1300.xaml", Guid.Empty, Guid.Empty)
            DBLayer.InsertElementHistData(db.Ds, mt, "DEF_NAME", "Name", pr("DEF_NAME").ToString, rg)
            DBLayer.InsertElementHistData(db.Ds, mt, "ASSIGN_INTERVALL", "Interval", pr("INTERVALL_INT").ToString, rg)
            DBLayer.InsertElementHistData(db.Ds, mt, "ITYPE_INTERVALLNAME", "Interval Name", pr("INTERVALL").ToString, rg)
        Next
        Assert.Equal("1 x Jahr Sichtpruefung", DBLayer.SelectPruefungenByRG(db.Ds, rg).Rows(0)("DisplayName"))
        Dim row = DBLayer.SelectElementHistorie(db.Ds, rg).Select("RG_EL_HIST_ID = '" & el.ToString & "'")(0)
        Assert.Equal({templ.ToString, CInt(DBLayer.RGElementType.DOXElem).ToString}, {row("EL_TEMPL_UID").ToString, row("EL_TYP_ID").ToString})
    End Sub

    ''' <summary>TemplateTree.LoadRGTemplates (WPF view): the round's templates under each assigned node, by kind of
    ''' assignment (here "children": the parents below the node).</summary>
    <Fact>
    Public Sub TemplatesOfTheRoundAreOfferedByTheirAssignment()
        Dim rg = DBLayer.InsertRundgang(db.Ds, "Vorlagen", 2)
        db.Ds.ExcecuteNonQuery("INSERT INTO BGH.RG_ElementsTemp (RG_ID, EL_TEMPL_UID, HID, NAME, INTEND, IS_PARENT) VALUES " &
            "(@p0, NEWID(), 'T1', 'Gebaeude', 1, 1), (@p0, NEWID(), 'T1-1', 'Heizung', 2, 1), (@p0, NEWID(), 'T1-1-1', 'Kessel', 3, 0), (@p0, NEWID(), 'T2-1', 'Lift', 2, 1)",
            db.Ds.GetNewParameter("@p0", rg))
        Dim bewart = DBLayer.SelectBewertungsartByRundgangArt(db.Ds, CInt(DBLayer.SelectRundgang(db.Ds, rg).Rows(0)("RG_TYP_ID")))
        DBLayer.InsertTemplateAssign(db.Ds, bewart, "T1", 120, "Haustechnik", Guid.NewGuid.ToString)
        Dim assign = DBLayer.SelectTemplateAssigns(db.Ds, bewart).Rows(0)
        Dim rows = DBLayer.SelectTemplates(db.Ds, rg).Select("IS_PARENT = 1 and HID like '" & assign("HID").ToString & "-%'", "HID")
        Assert.Equal({"Heizung"}, rows.Select(Function(r) r("NAME").ToString).ToArray())
        Assert.Equal("Haustechnik", assign("Rootname"))
    End Sub
End Class
