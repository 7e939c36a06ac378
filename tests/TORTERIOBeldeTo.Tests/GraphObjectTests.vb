Imports System.Drawing
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports Xunit

''' <summary>
''' Each kind of graph object as the plan view uses it: made by the document's factory, drawn by
''' the document, hit-tested with screen points, bounded, selected (grip points), moved and
''' rotated.
''' </summary>
Public Class GraphObjectTests

    <Fact>
    Public Sub Line_DrawSelectAndGripMove()
        Dim doc = NewDoc()
        Dim line = doc.AddLine("L", New TORTERIOPoint(10, 10), New TORTERIOPoint(110, 10))
        Dim bmp = Render(doc)
        Assert.True(Inked(bmp, 60, 10))
        Assert.False(Inked(bmp, 60, 30))

        line.SelectMe()
        Assert.True(doc.SelectedObjects.ContainsKey("L"))
        Dim grip As ISHGGripPoint = doc.GripPoints("L_LINE_END")
        grip.Move(New TORTERIOPoint(110, 50))
        Assert.Equal(50.0, line.EndPoint.Y)
        Assert.True(Inked(Render(doc), 110, 49))

        line.DeselectMe()
        Assert.Equal(0, doc.GripPoints.Count)
        Assert.False(doc.SelectedObjects.ContainsKey("L"))
    End Sub

    <Fact>
    Public Sub PolyLine_DrawHitBoundsSelectMove()
        Dim doc = NewDoc()
        Dim poly = doc.AddPolyLine("P", {New TORTERIOPoint(10, 10), New TORTERIOPoint(50, 10), New TORTERIOPoint(50, 40), New TORTERIOPoint(10, 40)})
        poly.Closed = True
        Assert.True(Inked(Render(doc), 10, 25))
        Assert.True(poly.PointInObject(Scr(30, 25)))
        Assert.False(poly.PointInObject(Scr(70, 25)))
        Assert.Equal(New RectangleF(10, 10, 40, 30), poly.GetBounds())

        poly.SelectMe()
        Assert.Equal(4, doc.GripPoints.Count)
        DirectCast(doc.GripPoints("PGPP_2"), ISHGGripPoint).Move(New TORTERIOPoint(60, 45))
        Assert.Equal(60.0, poly.Points(2).X)

        poly.MoveDelta(New TORTERIOPoint(100, 0))
        poly.MoveEnd()
        Assert.Equal(110.0, poly.Points(0).X)
    End Sub

    <Fact>
    Public Sub Circle_DrawHitBoundsSelectResize()
        Dim doc = NewDoc()
        Dim c = doc.AddCircle("C", New TORTERIOPoint(100, 75), 20)
        Dim bmp = Render(doc)
        Assert.True(Inked(bmp, 120, 75))
        Assert.False(Inked(bmp, 100, 75))
        Assert.True(c.PointInObject(Scr(110, 80)))
        Assert.False(c.PointInObject(Scr(130, 75)))
        Assert.Equal(New RectangleF(80, 55, 40, 40), c.GetBounds())

        c.SelectMe()
        Assert.Equal(5, doc.GripPoints.Count)
        DirectCast(doc.GripPoints("CCIRC_1"), ISHGGripPoint).Move(New TORTERIOPoint(130, 75))
        Assert.Equal(30.0, c.Radius)
        Assert.Equal(105.0, DirectCast(doc.GripPoints("CCIRC_2"), ISHGGripPoint).Y)

        ' Saved and loaded, the circle keeps its create and change stamps and its comment.
        c.SetAEComment("geprueft")
        Dim saved As New IO.MemoryStream()
        Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        formatter.Serialize(saved, c)
        saved.Position = 0
        Dim loaded = DirectCast(formatter.Deserialize(saved), ISHGCircle)
        Assert.Equal(30.0, loaded.Radius)
        Assert.Equal("geprueft", loaded.AEComment)
        Assert.Equal(c.CreateDateTime, loaded.CreateDateTime)
        Assert.Equal(c.AEDateTime, loaded.AEDateTime)
        Assert.NotNull(loaded.CreateDateTime)
    End Sub

    <Fact>
    Public Sub Circle_CenterGripMovesCenter()
        Dim doc = NewDoc()
        Dim c = doc.AddCircle("C", New TORTERIOPoint(100, 75), 20)
        c.SelectMe()
        DirectCast(doc.GripPoints("CCIRC_0"), ISHGGripPoint).Move(New TORTERIOPoint(150, 60))
        Assert.Equal(150.0, c.Center.X)
        Assert.Equal(60.0, c.Center.Y)
    End Sub

    <Fact>
    Public Sub GripPoint_MouseNear()
        ' The mouse, in document coordinates, is near a grip inside the grip's 10 pixel box, also
        ' when the grip is fixed on the screen (the circle's centre at screen (400, 300)).
        Dim doc = NewDoc()
        doc.Graph = Graphics.FromImage(New Bitmap(800, 600))
        Dim c = doc.AddCircle("C", New TORTERIOPoint(100, 75), 20)
        c.FixedScreen = True
        c.SelectMe()
        Dim grip = DirectCast(doc.GripPoints("CCIRC_0"), ISHGGripPoint)
        Assert.True(grip.IsMouseNear(New TORTERIOPoint(101, 75)))
        Assert.False(grip.IsMouseNear(New TORTERIOPoint(105, 75)))
    End Sub

    <Fact>
    Public Sub Arc_DrawHitBoundsSelectMove()
        Dim doc = NewDoc()
        Dim arc = doc.AddArc("A", New TORTERIOPoint(100, 75), 0, 180, 20)
        Dim bmp = Render(doc)
        Assert.True(Inked(bmp, 100, 95))
        Assert.False(Inked(bmp, 100, 55))
        Assert.True(arc.PointInObject(Scr(105, 80)))
        Assert.False(arc.PointInObject(Scr(130, 75)))
        Assert.Equal(New RectangleF(80, 55, 40, 40), arc.GetBounds())

        arc.SelectMe()
        Assert.True(doc.SelectedObjects.ContainsKey("A"))
        DirectCast(doc.GripPoints("ACIRC_0"), ISHGGripPoint).Move(New TORTERIOPoint(150, 75))
        Assert.True(Inked(Render(doc), 150, 95))
    End Sub

    <Fact>
    Public Sub Ellipses_DrawHitSelect()
        Dim doc = NewDoc()
        Dim el = doc.AddEllipse("E", New TORTERIOPoint(50, 75), New TORTERIOPoint(20, 95), New TORTERIOPoint(80, 55))
        Dim ea = doc.AddEllipticalArc("EA", New TORTERIOPoint(150, 75), New TORTERIOPoint(120, 95), New TORTERIOPoint(180, 55), 0, 180)
        Dim bmp = Render(doc)
        Assert.True(Inked(bmp, 80, 75))
        Assert.True(Inked(bmp, 150, 95))
        Assert.False(Inked(bmp, 150, 55))
        Assert.True(el.PointInObject(Scr(55, 75)))
        Assert.False(el.PointInObject(Scr(150, 140)))
        el.SelectMe()
        Assert.Equal(5, doc.GripPoints.Count)
        ' Grips 2 and 3 sit on the other two corners of the box, in document coordinates.
        Assert.Equal(New PointF(80, 95), DirectCast(doc.GripPoints("EELLIP_2"), ISHGGripPoint).ToPointF())
        Assert.Equal(New PointF(20, 55), DirectCast(doc.GripPoints("EELLIP_3"), ISHGGripPoint).ToPointF())
        ea.SelectMe()
        Assert.Equal({"EA"}, doc.SelectedObjects.Keys.ToArray())
        ' Drawn zoomed in, the arc's grips 2 and 3 still sit on its box's other two corners.
        ea.DeselectMe()
        doc.SetViewPortCAD(New TORTERIOPoint(100, 50), New TORTERIOPoint(200, 125))
        Render(doc)
        ea.SelectMe()
        Assert.Equal(New PointF(180, 95), DirectCast(doc.GripPoints("EAELLARC_2"), ISHGGripPoint).ToPointF())
        Assert.Equal(New PointF(120, 55), DirectCast(doc.GripPoints("EAELLARC_3"), ISHGGripPoint).ToPointF())
        doc.SetViewPortCAD(New TORTERIOPoint(0, 0), New TORTERIOPoint(200, 150))

        ' Fixed on the screen, the arc keeps its place and size there when the view is panned.
        ea.FixedScreen = True
        doc.SetViewPortCAD(New TORTERIOPoint(50, 0), New TORTERIOPoint(250, 150))
        Dim panned = Render(doc)
        Assert.True(Inked(panned, 150, 95))
        Assert.False(Inked(panned, 100, 95))
        Assert.Equal(240.0F, ea.GetBounds().Width)
    End Sub

    <Fact>
    Public Sub Ellipse_MatrixScalesAndTurnsOnEveryDraw()
        ' A 20 x 10 ellipse stretched twice along X and turned by 90: 10 wide, 40 high about (100, 75).
        Dim doc = NewDoc()
        Dim el = doc.AddEllipse("E", New TORTERIOPoint(50, 75), New TORTERIOPoint(40, 80), New TORTERIOPoint(60, 70))
        el.Matrix = New TORTERIO.BeldeTo.Matrix3(0, 0, 2, 1, 90)
        For redraw = 1 To 2
            Dim bmp = Render(doc)
            Assert.True(Inked(bmp, 100, 95))
            Assert.False(Inked(bmp, 80, 75))
        Next
        Assert.Equal(90.0, el.Matrix.RotateAngle)
        Assert.Equal(2.0, el.Matrix.ScaleX)

        ' In a block scaled 3 times along Y, an ellipse 20 wide and 10 high becomes 20 x 30.
        Dim blockDoc = NewDoc()
        Dim def = blockDoc.AddGroupDefiniton("BE")
        def.Extents = {New TORTERIOPoint(-10, -15), New TORTERIOPoint(10, 15)}
        Dim part As New ISHGEllipse("BE_E", New TORTERIOPoint(0, 0), New TORTERIOPoint(-10, 5), New TORTERIOPoint(10, -5))
        part.Document = blockDoc
        def.GraphObjects.Add(part, part.Name)
        blockDoc.AddGroupInstance("GE", "BE", New TORTERIOPoint(100, 75)).ScaleY = 3
        Dim blockBmp = Render(blockDoc)
        Assert.True(Inked(blockBmp, 100, 90))
        Assert.False(Inked(blockBmp, 75, 75))

        ' Placed by a matrix, an arc from 300 to 60 runs counterclockwise through 0: the right side about (150, 75).
        Dim arcDoc = NewDoc()
        Dim ea = arcDoc.AddEllipticalArc("EA", New TORTERIOPoint(50, 75), New TORTERIOPoint(20, 95), New TORTERIOPoint(80, 55), 300, 120)
        ea.EndAngle = 60
        ea.Matrix = New TORTERIO.BeldeTo.Matrix3(100, 0, 1, 1, 0)
        Dim arcBmp = Render(arcDoc)
        Assert.True(Inked(arcBmp, 180, 75))
        Assert.False(Inked(arcBmp, 150, 95))
    End Sub

    <Fact>
    Public Sub Ellipses_CopyDrawsLikeOriginal()
        ' Placed by a matrix, the arc runs from start to end, turned by 270 for main 180 and minor
        ' 90: the lower right quarter about (150, 75).
        Dim doc = NewDoc()
        Dim ea = doc.AddEllipticalArc("EA", New TORTERIOPoint(50, 75), New TORTERIOPoint(20, 95), New TORTERIOPoint(80, 55), 0, 180)
        ea.EndAngle = 90
        ea.MainAngle = 180
        ea.MinorAngle = 90
        ea.Matrix = New TORTERIO.BeldeTo.Matrix3(100, 0, 1, 1, 0)
        ' An ellipse 60 wide and 40 high, turned by 90: 40 wide and 60 high.
        Dim el = doc.AddEllipse("E", New TORTERIOPoint(50, 75), New TORTERIOPoint(20, 95), New TORTERIOPoint(80, 55))
        el.EllipsRotation = 90
        Dim bmp As New Bitmap(800, 600)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            DirectCast(ea.Copy(), ISHGBase).Draw(g)
            DirectCast(el.Copy(), ISHGBase).Draw(g)
        End Using
        Assert.True(Inked(bmp, 171, 61))
        Assert.False(Inked(bmp, 171, 89))
        Assert.True(Inked(bmp, 50, 105))
        Assert.False(Inked(bmp, 80, 75))
    End Sub

    <Fact>
    Public Sub Texts_DrawHitMove()
        Dim doc = NewDoc()
        Dim txt = doc.AddText("T", New TORTERIOPoint(20, 100), "Raum 1")
        txt.CadHeight = 5
        Dim st = doc.AddSingleText("S", New TORTERIOPoint(100, 50), "Plan EG")
        st.Font = New Font("DejaVu Sans", 10)
        st.TextHeight = 6
        Dim bmp = Render(doc)
        Assert.True(Inked(bmp, 23, 97, 8))
        Assert.True(Inked(bmp, 115, 53, 10))
        doc.Graph = Graphics.FromImage(bmp) ' the view's Graphics, which the text measures with
        Assert.True(txt.PointInObject(Scr(21, 99)))
        Assert.False(txt.PointInObject(Scr(21, 120)))

        txt.MoveDelta(New TORTERIOPoint(10, 0))
        txt.MoveEnd()
        Assert.Equal(30.0, txt.X)
        st.RotateDelta(-30)
        st.RotateEnd(False)
        Assert.Equal(30.0, st.Rotation)

        ' After a text is drawn, the brush and pen selected before are selected again.
        Using g = Graphics.FromImage(bmp)
            Dim ownBrush = TORTERIO.BeldeTo.Win32.GDI.CreateSolidBrush(0)
            Dim ownPen = TORTERIO.BeldeTo.Win32.GDI.CreatePen(0, 1, 0)
            Dim hdc = g.GetHdc()
            TORTERIO.BeldeTo.Win32.GDI.SelectObject(hdc, ownBrush)
            TORTERIO.BeldeTo.Win32.GDI.SelectObject(hdc, ownPen)
            g.ReleaseHdc(hdc)
            Using ntr As New TORTERIO.BeldeTo.NativeTextRenderer(g, False)
                ntr.DrawString("Raum 2", New Font("DejaVu Sans", 20), Color.Black, New PointF(10, 40))
            End Using
            hdc = g.GetHdc()
            Dim selectedBrush = TORTERIO.BeldeTo.Win32.GDI.SelectObject(hdc, ownBrush)
            Dim selectedPen = TORTERIO.BeldeTo.Win32.GDI.SelectObject(hdc, ownPen)
            g.ReleaseHdc(hdc)
            Assert.Equal(ownBrush, selectedBrush)
            Assert.Equal(ownPen, selectedPen)
        End Using
    End Sub

    <Fact>
    Public Sub Icons_DrawHitBoundsSelectMove()
        Dim doc = NewDoc()
        Dim img As New Bitmap(16, 16)
        Using g = Graphics.FromImage(img)
            g.Clear(Color.Orange)
        End Using
        Dim ico = doc.AddIcon("I", New TORTERIOPoint(50, 50), img)
        Dim si = doc.AddScriptIcon("SI", New TORTERIOPoint(150, 50), "")
        Dim bmp = Render(doc)
        Assert.True(Inked(bmp, 50, 50, 10))
        Assert.True(Inked(bmp, 150, 50, 10))
        Assert.Equal(4.0F, ico.GetBounds().Width)
        Assert.True(ico.PointInObject(Scr(51, 49)))
        Assert.False(ico.PointInObject(Scr(70, 70)))
        Assert.True(si.PointInObject(Scr(151, 49)))

        ico.SelectMe()
        Assert.True(doc.GripPoints.ContainsKey("IICO_0"))
        ico.MoveDelta(New TORTERIOPoint(5, 5))
        ico.MoveEnd()
        Assert.Equal(55.0, ico.X)
        si.SelectMe()
        Assert.False(doc.GripPoints.ContainsKey("IICO_0"))
    End Sub

    <Fact>
    Public Sub GroupInstance_DrawHitBoundsSelectMoveRotate()
        Dim doc = NewDoc()
        Dim gi = Block(doc, "G1", 100, 50)
        Dim defText As New ISHGSingleText("B_T", New TORTERIOPoint(2, 8), "A") ' shared by every instance of "B"
        DirectCast(doc.GeomGroupDefinitions("B"), ISHGGroupDefinition).GraphObjects.Add(defText, defText.Name)
        Dim attr As New ISHGAttribute("NR", New TORTERIOPoint(12, 3), "T1") ' offset from the insertion point
        attr.Font = New Font("DejaVu Sans", 10)
        attr.TextHeight = 4
        gi.Attributes.Add(attr)
        Dim bmp = Render(doc)
        Assert.True(Inked(bmp, 100, 55))
        Assert.True(Inked(bmp, 110, 55))
        Assert.True(Inked(bmp, 114, 54, 6))
        Assert.True(gi.PointInObject(Scr(105, 55)))
        Assert.False(gi.PointInObject(Scr(95, 55)))
        Assert.Equal(New RectangleF(100, 50, 10, 10), gi.GetBounds())

        gi.SelectMe()
        Assert.True(doc.GripPoints.ContainsKey("G1GROUP_INS_0"))
        Assert.True(doc.GripPoints.ContainsKey("G1__NR_ATT_GROUP_INS_0"))
        gi.MoveDelta(New TORTERIOPoint(-50, 0))
        gi.MoveEnd()
        Assert.Equal(50.0, gi.X)

        gi.RotateDelta(90)
        gi.RotateEnd(False)
        Assert.Equal(90.0, gi.Rotation)
        Assert.True(Inked(Render(doc), 45, 55))
        Assert.Equal(2.0, defText.X)
        Assert.Equal(8.0, defText.Y)
        Assert.Equal(0.0, defText.Rotation)
        Assert.Equal(-3.0, attr.X, 6) ' the instance's own attribute turns with it
        Assert.Equal(12.0, attr.Y, 6)
    End Sub

    <Fact>
    Public Sub HatchAndView_Draw()
        Dim doc = NewDoc()
        Dim hatch = doc.AddHatch("H", "")
        hatch.GeomHatchDefinitions.Add(New ISHGLinie("H1", New TORTERIOPoint(10, 140), New TORTERIOPoint(60, 140)), "H1")

        Dim model = NewDoc()
        model.AddLine("M", New TORTERIOPoint(0, 0), New TORTERIOPoint(200, 150))
        Dim view = doc.AddView("V", New Rectangle(400, 300, 200, 150), New TORTERIORectangle(0, 0, 200, 150))
        view.ModelDoc = model
        Dim emfPath = IO.Path.Combine(IO.Path.GetTempPath(), "beldeto_view.emf")
        IO.File.WriteAllBytes(emfPath, MetaFileTests.Emf())
        view.MeataImg = New Imaging.Metafile(emfPath)

        Dim bmp = Render(doc)
        Assert.True(Inked(bmp, 30, 140))
        Assert.True(Inked(bmp, 125, 75))
        Assert.True(view.PointInObject(New TORTERIOPoint(500, 400)))
        Assert.False(view.PointInObject(New TORTERIOPoint(300, 400)))

        ' Fixed on the screen, the view's grips sit at its four screen corners, in the order of
        ' its CAD grips (bottom-left, bottom-right, top-right, top-left).
        view.FixedScreen = True
        view.SelectMe()
        Dim corners = Enumerable.Range(0, 4).Select(Function(i) DirectCast(doc.GripPoints("VGPP_" & i), ISHGGripPoint).ToPointF()).ToArray()
        Assert.Equal({New PointF(400, 450), New PointF(600, 450), New PointF(600, 300), New PointF(400, 300)}, corners)

        ' Zoomed out to 4, the model drawn over the image (101 x 101 pixels, showing CAD 0..101,
        ' drawn from (0, -101)) still lines up with it: the model's line at CAD y 66 crosses the
        ' image's red square (pixels 10..60) in its middle row 35, at screen y -101 + 35 * 4.
        Dim zoomed = NewDoc()
        Dim zoomedView = zoomed.AddView("Z", New Rectangle(0, 0, 800, 600), New TORTERIORectangle(0, 0, 101, 101))
        zoomedView.MeataImg = view.MeataImg
        zoomedView.ModelDoc = NewDoc()
        zoomedView.ModelDoc.AddLine("M", New TORTERIOPoint(10, 66), New TORTERIOPoint(60, 66))
        zoomedView.ZoomX = 4
        Dim zbmp = Render(zoomed)
        Assert.Equal(Color.Red.ToArgb(), zbmp.GetPixel(140, 30).ToArgb())
        Assert.NotEqual(Color.Red.ToArgb(), zbmp.GetPixel(140, 39).ToArgb())

        ' Dragged 101 pixels down at zoom 1, the image is drawn from (0, 0), and the model's line
        ' moves with it to screen y 35.
        zoomedView.ZoomX = 1
        Dim leftButton As New Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 1, 0, 0, 0)
        zoomedView.MouseDown(New TORTERIOPoint(50, 100), leftButton)
        zoomedView.MouseMove(New TORTERIOPoint(50, 74.75), leftButton)
        Dim pbmp = Render(zoomed)
        Assert.Equal(Color.Red.ToArgb(), pbmp.GetPixel(35, 30).ToArgb())
        Assert.NotEqual(Color.Red.ToArgb(), pbmp.GetPixel(35, 35).ToArgb())
    End Sub

    ''' <summary>A block "B" (10 x 10 square) and its instance at (x, y).</summary>
    Friend Shared Function Block(doc As ISHGDocument, name As String, x As Double, y As Double) As ISHGGroupInstance
        If Not doc.GeomGroupDefinitions.ContainsKey("B") Then
            Dim def = doc.AddGroupDefiniton("B")
            def.Extents = {New TORTERIOPoint(0, 0), New TORTERIOPoint(10, 10)}
            Dim sq As New ISHGPolyLine("B_Q", {New TORTERIOPoint(0, 0), New TORTERIOPoint(10, 0), New TORTERIOPoint(10, 10), New TORTERIOPoint(0, 10)})
            sq.Document = doc
            sq.Closed = True
            def.GraphObjects.Add(sq, sq.Name)
        End If
        Return doc.AddGroupInstance(name, "B", New TORTERIOPoint(x, y))
    End Function

End Class
