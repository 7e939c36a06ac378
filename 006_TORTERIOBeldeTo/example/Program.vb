' Example for 006 TORTERIO.BeldeTo: builds a document with layers, adds one object of each kind
' through the document's factories, draws it into a bitmap and writes the PNG.
' Usage: mono BeldeToExample.exe [output.png]
Imports System.Drawing
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects

Module Program
    Function Main(args As String()) As Integer
        Dim outFile As String = If(args.Length > 0, args(0), "plan.png")
        Dim doc As New ISHGDocument()
        doc.SetViewPortScreen(New PointF(0, 600), New PointF(800, 0))
        doc.SetViewPortCAD(New TORTERIOPoint(0, 0), New TORTERIOPoint(200, 150))

        Dim lm = doc.LayerManager
        lm.AddLayer("Bau").Color = Color.DarkBlue
        lm.AddLayer("Text", "Bau").InheritFromParent = True
        lm.AddLayer("Symbole").Color = Color.DarkGreen
        lm.GetLayer("Symbole").Alpha = 200

        lm.SetCurrentLayer("Bau")
        doc.AddLine("Linie", New TORTERIOPoint(10, 10), New TORTERIOPoint(190, 10))
        doc.AddPolyLine("Raum", {New TORTERIOPoint(10, 20), New TORTERIOPoint(90, 20), New TORTERIOPoint(90, 70), New TORTERIOPoint(10, 70)}).Closed = True
        Dim circle = doc.AddCircle("Kreis", New TORTERIOPoint(130, 45), 20)
        doc.AddArc("Bogen", New TORTERIOPoint(170, 45), 0, 180, 15)
        doc.AddEllipse("Ellipse", New TORTERIOPoint(40, 110), New TORTERIOPoint(15, 125), New TORTERIOPoint(65, 95))
        doc.AddEllipticalArc("Ellipsenbogen", New TORTERIOPoint(110, 110), New TORTERIOPoint(85, 125), New TORTERIOPoint(135, 95), 0, 270)

        lm.SetCurrentLayer("Text")
        doc.AddText("Text", New TORTERIOPoint(12, 85), "Raum 1").CadHeight = 5
        Dim st = doc.AddSingleText("Einzeltext", New TORTERIOPoint(100, 80), "Plan EG")
        st.Font = New Font("DejaVu Sans", 10)
        st.TextHeight = 6

        lm.SetCurrentLayer("Symbole")
        Dim bmp16 As New Bitmap(16, 16)
        Using gi = Graphics.FromImage(bmp16)
            gi.Clear(Color.Orange)
        End Using
        doc.AddIcon("Icon", New TORTERIOPoint(150, 120), bmp16)
        doc.AddScriptIcon("Skripticon", New TORTERIOPoint(175, 120), "")

        ' A block: its definition holds a rectangle outline and an attribute; an instance places it.
        Dim def = doc.AddGroupDefiniton("Tuer")
        def.Extents = {New TORTERIOPoint(0, 0), New TORTERIOPoint(10, 10)}
        Dim outline As New ISHGPolyLine("Tuer_Rahmen", {New TORTERIOPoint(0, 0), New TORTERIOPoint(10, 0), New TORTERIOPoint(10, 10), New TORTERIOPoint(0, 10)})
        outline.Document = doc
        outline.Closed = True
        def.GraphObjects.Add(outline, outline.Name)
        Dim gi1 = doc.AddGroupInstance("Tuer_1", "Tuer", New TORTERIOPoint(150, 75))
        Dim attr As New ISHGAttribute("Tuer_1_Nr", New TORTERIOPoint(2, 3), "T1")
        attr.Font = New Font("DejaVu Sans", 10)
        attr.TextHeight = 4
        attr.AcadTag = "NR"
        gi1.Attributes.Add(attr)
        doc.AddHatch("Schraffur", "Tuer").GeomHatchDefinitions.Add(New ISHGLinie("Schraffur_1", New TORTERIOPoint(100, 130), New TORTERIOPoint(130, 140)), "Schraffur_1")
        ' A view frame (its metafile here is empty: Mono records no metafiles).
        Dim view = doc.AddView("Ansicht", New Rectangle(630, 440, 160, 150), New TORTERIORectangle(0, 0, 100, 100))
        Using b1 As New Bitmap(1, 1), g1 = Graphics.FromImage(b1)
            Dim hdc = g1.GetHdc()
            view.MeataImg = New Imaging.Metafile(New IO.MemoryStream(), hdc)
            g1.ReleaseHdc(hdc)
        End Using

        ' In edit mode a selected object shows its grip points.
        doc.GraphEditmode = True
        circle.SelectMe()

        Using bmp As New Bitmap(800, 600), g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            doc.Draw(g, True, True)
            bmp.Save(outFile, Imaging.ImageFormat.Png)
        End Using
        Console.WriteLine("Objekte: " & doc.GraphObjects.Count & ", Ebenen: " & lm.AllLayers.Count & " -> " & outFile)
        Return 0
    End Function
End Module
