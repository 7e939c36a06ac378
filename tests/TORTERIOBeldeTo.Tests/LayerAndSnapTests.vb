Imports System.Drawing
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports Xunit

''' <summary>The layer tree of a document, and snapping a dragged grip point.</summary>
Public Class LayerAndSnapTests

    <Fact>
    Public Sub Layers_AddCurrentRenameFreezeRemove()
        Dim doc = NewDoc()
        Dim lm = doc.LayerManager
        lm.AddLayer("Bau")
        Assert.NotNull(lm.AddLayer("Wand", "Bau"))
        Assert.Equal({"Top", "Bau", "Wand"}, Flatten(lm.GetLayersAsTree()))

        Assert.False(lm.SetCurrentLayer("Fehlt"))
        Assert.True(lm.SetCurrentLayer("Wand"))
        Dim line = doc.AddLine("L", New TORTERIOPoint(10, 10), New TORTERIOPoint(110, 10))
        Assert.Equal("Wand", line.LayerName)
        Assert.True(lm.GetLayer("Wand")("L"))

        lm.ChangeLayerName("Wand", "Mauer")
        Assert.Equal("Mauer", line.LayerName)
        Assert.Equal("Bau", lm.GetLayer("Mauer").ParentLayer.Name)

        lm.GetLayer("Mauer").Frozen = True
        Assert.False(Inked(Render(doc), 60, 10))

        Assert.False(lm.RemoveLayer("Mauer"))
        Assert.True(lm.RemoveLayer("Mauer", True))
        Assert.False(doc.GraphObjects.ContainsKey("L"))
        Assert.Null(lm.GetLayer("Mauer"))
    End Sub

    <Fact>
    Public Sub Layers_InheritFromParent()
        Dim lm = NewDoc().LayerManager
        Dim parent = lm.AddLayer("Bau")
        Dim child = lm.AddLayer("Wand", "Bau")
        parent.Color = Color.Red
        parent.Frozen = True
        child.Color = Color.Blue
        Assert.Equal(Color.Blue.ToArgb(), child.Color.ToArgb())
        Assert.False(child.Frozen)
        child.InheritFromParent = True
        Assert.Equal(Color.Red.ToArgb(), child.Color.ToArgb())
        Assert.True(child.Frozen)
    End Sub

    <Fact>
    Public Sub Snap_GripJumpsToNearestSnapPoint()
        Dim doc = NewDoc()
        Dim c1 = doc.AddCircle("C1", New TORTERIOPoint(50, 50), 40)
        Dim c2 = doc.AddCircle("C2", New TORTERIOPoint(53, 50), 40)
        Dim line = doc.AddLine("L", New TORTERIOPoint(0, 0), New TORTERIOPoint(10, 10))
        line.SelectMe()
        Dim mouse As New TORTERIOPoint(52.5, 51)
        For Each o In doc.GraphObjects
            If TypeOf o Is ISnapPointPopulate Then DirectCast(o, ISnapPointPopulate).PopulateSnapPoint(mouse)
        Next
        Assert.Equal(2, doc.SnapPoints.Count)
        Assert.Same(c2, doc.GetNearestSnapPoint().AttachedPoint)

        DirectCast(doc.GripPoints("L_LINE_END"), ISHGGripPoint).Move(mouse)
        Assert.Equal(53.0, line.EndPoint.X)
        Assert.Equal(50.0, line.EndPoint.Y)

        ' a circle's centre grip takes the circle's centre along to the snap point
        c1.SelectMe()
        DirectCast(doc.GripPoints("C1CIRC_0"), ISHGGripPoint).Move(mouse)
        Assert.Equal(53.0, c1.X)

        ' an owner without its own grip handling (a text) is placed at the snap point too
        Dim text = doc.AddText("T", New TORTERIOPoint(0, 0), "Raum")
        text.SelectMe()
        DirectCast(doc.GripPoints("TTXT_0"), ISHGGripPoint).Move(mouse)
        Assert.Equal(53.0, text.X)
    End Sub

    Private Shared Function Flatten(node As Windows.Forms.TreeNode) As String()
        Dim names As New List(Of String) From {node.Text}
        For Each n As Windows.Forms.TreeNode In node.Nodes
            names.AddRange(Flatten(n))
        Next
        Return names.ToArray()
    End Function

    <Fact>
    Public Sub Layers_RenamedCurrentLayerStaysCurrent()
        Dim doc = NewDoc()
        Dim lm = doc.LayerManager
        lm.AddLayer("Wand")
        lm.SetCurrentLayer("Wand")
        lm.ChangeLayerName("Wand", "Mauer")
        Assert.Equal("Mauer", doc.AddLine("L", New TORTERIOPoint(10, 10), New TORTERIOPoint(110, 10)).LayerName)
    End Sub

    <Fact>
    Public Sub Layers_RemoveUnknownImageKeepsStoredImages()
        Dim layer = NewDoc().LayerManager.AddLayer("Bau")
        layer.AddImage("Foto", New Bitmap(4, 4))
        layer.RemoveImage("Fehlt")
        Assert.Equal({"Foto"}, layer.RefImages.Select(Function(r) r.Key).ToArray())
    End Sub
End Class
