Imports Begehung.Core
Imports TORTERIO.BLL.FmsTreeNodes
Imports Xunit

''' <summary>BG3: the FM tree picker; BG4: the element filter and element list of a round.</summary>
<Collection("bgh")>
Public Class FilterTests
    Private ReadOnly db As BghDatabase

    Public Sub New(db As BghDatabase)
        Me.db = db
    End Sub

    Private Shared Function Find(nodes As TreeNodeCollection, rkv As String) As cFMSTreeNode
        For Each n As TreeNode In nodes
            If TypeOf n Is cFMSTreeNode AndAlso CType(n, cFMSTreeNode).RKVId = rkv Then Return CType(n, cFMSTreeNode)
            Dim c = Find(n.Nodes, rkv)
            If c IsNot Nothing Then Return c
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub TreePickerMarksTheObjectAndLoadsRoomsOnExpand()
        Dim sel As New ucFMSTreeSelector With {.RKV_ID = "100001-001"}
        Using f = Shown(sel)
            Dim tree = Ctl(Of TreeView)(sel, "trvFMS")
            Assert.Equal({"100001", "100001-001", "100001-001-01"}, sel.SelectedNodes.Keys.OrderBy(Function(k) k).ToArray())
            Dim floor = Find(tree.Nodes, "100001-001-01")
            floor.Expand()
            Application.DoEvents()
            Dim room = Find(tree.Nodes, "100001-001-01-002")
            Assert.Equal("E02 (Lager)", room.Text)
            room.Checked = True
            Assert.True(sel.SelectedNodes.ContainsKey("100001-001-01-002"))
            floor.Checked = False
            Assert.False(room.Checked)
            Assert.False(sel.SelectedNodes.ContainsKey("100001-001-01-002"))
        End Using
    End Sub

    ''' <summary>The edit types were never loaded, and the same row was added three times.</summary>
    <Fact>
    Public Sub ElementFilterListsTheRoundsFiltersWithEditTypes()
        DBLayer.InsertRGElementFilter(db.Ds, db.Rg(1), 3, 3, "100001-001", 49)
        Dim uc As New ucRGElementsFilter
        Using f = Shown(uc)
            uc.RGId = db.Rg(1)
            Application.DoEvents()
            Dim grid = Ctl(Of DataGridView)(uc, "dgFilter")
            Assert.Equal("100001-001", CType(grid.Rows(0).DataBoundItem, DataRowView)("RKV_ID"))
            Dim types = CType(Ctl(Of DataGridViewComboBoxColumn)(uc, "colEditType").DataSource, DataTable)
            Assert.Equal({1, 2, 3}, types.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("id"))).ToArray())
        End Using
    End Sub

    ''' <summary>"Select nodes" opens the tree picker as a dialog (its themed tree closed it at once); a ticked room joins the filter.</summary>
    <Fact>
    Public Sub SelectNodesAddsTheTickedRoomToTheFilter()
        Dim uc As New ucRGElementsFilter
        Using f = Shown(uc)
            uc.RGId = db.Rg(0)
            OnOpen(Of FDialogContainer)(Sub(d)
                                            Dim tree = Ctl(Of TreeView)(d.Control, "trvFMS")
                                            Find(tree.Nodes, "100001-001-01").Expand()
                                            Find(tree.Nodes, "100001-001-01-002").Checked = True
                                            d.DialogResult = DialogResult.OK
                                        End Sub)
            Ctl(Of Button)(uc, "cmdSelectNodes").PerformClick()
            Dim grid = Ctl(Of DataGridView)(uc, "dgFilter")
            Assert.Contains("100001-001-01-002", grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CType(r.DataBoundItem, DataRowView)("RKV_ID").ToString()))
        End Using
    End Sub

    <Fact>
    Public Sub ApplyingTheFilterBuildsTheRoundsElementsAndRoomData()
        Dim rg = DBLayer.InsertRundgang(db.Ds, "Filter", 1)
        Dim ab = DBLayer.InsertRundgangAbschnitt(rg, "", Today)
        DBLayer.InsertRGElementFilter(db.Ds, rg, 3, 3, "100001-001", 49)
        DBLayer.InsertRGElementFilter(db.Ds, rg, 4, 4, "100001-001-01", 49)
        Dim uc As New ucRGElements(rg, ab)
        Using f = Shown(uc)
            Answer("OK")
            Invoke(uc, "cmdApplyFilter_Click", uc, EventArgs.Empty)
        End Using
        Dim els = db.Ds.RunQuery("SELECT EL_ID FROM BGH.RG_ELEMENTE_HISTORIE WHERE RG_ID = @r", db.Ds.GetNewParameter("@r", rg))
        Assert.Equal({"100001-001-01-001", "100001-001-01-002", "3", "4"}, els.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).OrderBy(Function(k) k).ToArray())
        Dim rooms = db.Ds.RunQuery("SELECT Bezeichnung FROM BGH.RG_ABSCHN_RAUMZUSATZDATEN WHERE RG_ABSCHN_ID = @a", db.Ds.GetNewParameter("@a", ab))
        Assert.Equal({"Buero", "Lager"}, rooms.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).OrderBy(Function(k) k).ToArray())
    End Sub

    ''' <summary>A preventive round copies the floor categories of the object's previous closed round with their rooms; the
    ''' rooms were looked up by columns the history rows do not have (EL_PARENT_ID, EL_HIST_ID), which threw.</summary>
    <Fact>
    Public Sub FloorCategoriesAreCopiedWithTheirRoomsFromThePreviousRound()
        Dim last = DBLayer.InsertRundgang(db.Ds, "Vorjahr", 2), rg = DBLayer.InsertRundgang(db.Ds, "Heuer", 2)
        db.Ds.ExcecuteNonQuery("UPDATE BGH.RG SET STATUSNUM = 50, CRDAT = '2025-01-10' WHERE RG_ID = @p0", db.Ds.GetNewParameter("@p0", last))
        For Each r In {last, rg}
            DBLayer.InsertElementHistData(db.Ds, r, "OBJID", "OBJID", "100009-001", r)
        Next
        Dim kat = DBLayer.InsertElementHist(db.Ds, last, Guid.Empty, "0", "7", DBLayer.RGElementType.FLKat, 1, "")
        DBLayer.InsertElementHistData(db.Ds, kat, "NAME", "Name", "Bueroflaechen", last)
        Dim room = DBLayer.InsertElementHist(db.Ds, last, kat, "49", "100009-001-01-001", DBLayer.RGElementType.RKVElem, 1, "")
        DBLayer.InsertElementHistData(db.Ds, room, "NUTZUNG", "Nutzung", "Buero", last)
        DBLayer.InsertElementHist(db.Ds, last, Guid.Empty, "49", "100009-001-01-002", DBLayer.RGElementType.RKVElem, 1, "")
        DBLayer.ApplyElementFilter(db.Ds, rg)
        Dim copied = db.Ds.RunQuery("SELECT r.RG_EL_HIST_ID, r.EL_ID FROM BGH.RG_ELEMENTE_HISTORIE r JOIN BGH.RG_ELEMENTE_HISTORIE k ON r.RG_EL_HIST_PID = k.RG_EL_HIST_ID " &
            "WHERE r.RG_ID = @p0 AND k.EL_ID = '7' AND k.EL_TYP_ID = 150", db.Ds.GetNewParameter("@p0", rg))
        Assert.Equal({"100009-001-01-001"}, copied.Rows.Cast(Of DataRow).Select(Function(r) r("EL_ID").ToString()).ToArray())
        Assert.Equal("Buero", DBLayer.SelectElementDaten(Of String)(db.Ds, CType(copied.Rows(0)("RG_EL_HIST_ID"), Guid), "NUTZUNG"))
    End Sub

    ''' <summary>A failed bulk copy of the buffered history rows (here: a transaction already open on the connection) was
    ''' only logged and the rows dropped; the failure reaches the caller and the next flush writes the kept rows.</summary>
    <Fact>
    Public Sub FailedBulkCopyIsReportedAndKeepsTheBufferedRows()
        Dim rg = DBLayer.InsertRundgang(db.Ds, "Bulk", 1)
        Dim ds As New TORTERIO.XMLStructure.TORTERIOSqlServerDS(BghDatabase.Server, "bgh_test", "sa", "x")
        DBLayer.ElementHistAddToBulk(rg, Guid.Empty, "10", "0", DBLayer.RGElementType.FLKatMain, 1, "")
        ds.BeginTransaction()
        Assert.Throws(Of InvalidOperationException)(Sub() DBLayer.InsertElementHistBulk(ds))
        ds.RollbackTransaction()
        DBLayer.InsertElementHistBulk(ds)
        ds.CloseConnection()
        Assert.Equal("10", db.Scalar("SELECT EL_TYP FROM BGH.RG_ELEMENTE_HISTORIE WHERE RG_ID = @p0", rg))
    End Sub
End Class
