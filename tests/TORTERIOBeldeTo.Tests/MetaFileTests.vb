Imports System.Drawing
Imports System.IO
Imports System.Text
Imports TORTERIO.BeldeTo
Imports Xunit

''' <summary>MetaFileDrawing draws an EMF file: record by record (managed) and through GDI.</summary>
Public Class MetaFileTests

    <Theory>
    <InlineData(False, False)>
    <InlineData(True, False)>
    <InlineData(True, True)>
    Public Sub Metafile_FilledPolygonIsDrawn(viaGdi As Boolean, withoutRectangles As Boolean)
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "beldeto_test.emf")
        File.WriteAllBytes(path, Emf(withRectangle:=True))
        Using bmp As New Bitmap(100, 100), g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            ' 96 dpi and a 96-pixel frame for a 100-unit paper: one EMF unit is one pixel.
            If viaGdi And Not withoutRectangles Then
                Call New MetaFileDrawing().DrawMetafile(g, New RectangleF(0, 0, 100, 100), New SizeF(100, 100), path, True)
            Else
                ' through GDI this plays a copy of the file without its rectangle records, into the rectangle
                Call New MetaFileDrawing().DrawMetafile2(g, New RectangleF(0, 0, 96, 96), New SizeF(100, 100), path, viaGdi)
            End If
            If withoutRectangles Then
                ' the rewritten file's header counts its own bytes and records
                Dim written = File.ReadAllBytes(IO.Path.Combine(IO.Path.GetTempPath(), "tempwRect.emf"))
                Assert.Equal({written.Length, 5}, {BitConverter.ToInt32(written, 48), BitConverter.ToInt32(written, 52)})
            End If
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(35, 35).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(80, 80).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub Metafile_PolygonOfManyPointsIsDrawnWhole()
        ' 300 points, 75 along each edge of the square: the point count needs two bytes.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "beldeto_test300.emf")
        File.WriteAllBytes(path, Emf(75))
        Using bmp As New Bitmap(100, 100), g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            Call New MetaFileDrawing().DrawMetafile2(g, New RectangleF(0, 0, 96, 96), New SizeF(100, 100), path, False)
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(35, 35).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub Metafile_TextIsDrawnInTheSelectedBrushAlone()
        ' blue brush 1 and a 40-pixel font 2 selected, "HH" with its baseline at (10, 60), x scale 10.0F
        Dim font = Ints(82, 104, 2, -40).Concat(New Byte(87) {})
        Dim text = Ints(84, 80, 0, 0, 0, 0, 1, &H41200000, &H41200000, 10, 60, 2, 76, 0, 0, 0, 0, 0, 0).Concat(Encoding.Unicode.GetBytes("HH"))
        Using bmp = Drawn(Ints(39, 24, 1, 0, &HFF0000, 0), Ints(37, 12, 1), font, Ints(37, 12, 2), text)
            Dim colours = (From x In Enumerable.Range(0, bmp.Width), y In Enumerable.Range(0, bmp.Height) Select bmp.GetPixel(x, y)).ToList()
            Assert.Contains(Color.Blue.ToArgb(), colours.Select(Function(c) c.ToArgb()))
            Assert.DoesNotContain(colours, Function(c) c.R > c.B OrElse c.G > c.B)
        End Using
    End Sub

    <Fact>
    Public Sub Metafile_LineOfTheNullPenIsNotDrawn()
        ' the stock null pen selected, then a polyline of the points (10, 10) and (60, 60)
        Using bmp = Drawn(Ints(37, 12, &H80000008), Ints(90, 44, 0, 0, 0, 0, 1, 2, 2, &HA000A, &H3C003C))
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(35, 35).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub Metafile_BitmapIsDrawnInItsColoursAndUpright()
        ' an 8 x 8 bitmap at (10, 10), 32 bits a pixel (blue, green, red, unused), bottom row first:
        ' four rows of blue below four rows of white
        Dim bits = Enumerable.Repeat(Ints(&HFF), 32).Concat(Enumerable.Repeat(Ints(&HFFFFFF), 32)).SelectMany(Function(b) b)
        Dim record = Ints(80, 372, 0, 0, 0, 0, 10, 10, 0, 0, 8, 8, 76, 40, 116, 256, 0, 0, 8, 40, 8, 8, &H200001, 0, 256, 0, 0, 0, 0).Concat(bits)
        Using bmp = Drawn(record)
            Assert.Equal({Color.White.ToArgb(), Color.Blue.ToArgb()}, {bmp.GetPixel(14, 12).ToArgb(), bmp.GetPixel(14, 16).ToArgb()})
        End Using
        ' the same at 24 bits a pixel, 5 pixels wide: each row is 15 bytes and one byte of padding
        Dim row = Function(pixel As Byte()) Enumerable.Repeat(pixel, 5).SelectMany(Function(b) b).Concat({CByte(0)})
        Dim bits24 = Enumerable.Repeat(row({255, 0, 0}), 4).Concat(Enumerable.Repeat(row({255, 255, 255}), 4)).SelectMany(Function(b) b)
        Using bmp = Drawn(Ints(80, 244, 0, 0, 0, 0, 10, 10, 0, 0, 5, 8, 76, 40, 116, 128, 0, 0, 8, 40, 5, 8, &H180001, 0, 128, 0, 0, 0, 0).Concat(bits24))
            Assert.Equal({Color.White.ToArgb(), Color.Blue.ToArgb()}, {bmp.GetPixel(12, 12).ToArgb(), bmp.GetPixel(12, 16).ToArgb()})
        End Using
    End Sub

    <Fact>
    Public Sub Metafile_WorldTransformMovesTheShapes()
        ' a transform moving by 100 along x (iMode 2, MWT_LEFTMULTIPLY), then the red square 10..60
        Dim square = Ints(86, 44, 0, 0, 0, 0, 4, &HA000A, &HA003C, &H3C003C, &H3C000A)
        Using bmp = Drawn(Ints(36, 36, &H3F800000, 0, 0, &H3F800000, &H42C80000, 0, 2), Ints(39, 24, 1, 0, &HFF, 0), Ints(37, 12, 1), square)
            Assert.Equal({Color.Red.ToArgb(), Color.White.ToArgb()}, {bmp.GetPixel(135, 35).ToArgb(), bmp.GetPixel(35, 35).ToArgb()})
        End Using
    End Sub

    ''' <summary>Draws the records, between a header and the end record, record by record into a 300 x 200 bitmap.</summary>
    Private Shared Function Drawn(ParamArray records As IEnumerable(Of Byte)()) As Bitmap
        Dim body = records.SelectMany(Function(r) r).Concat(Ints(14, 20, 0, 16, 20)).ToArray()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "beldeto_records.emf")
        File.WriteAllBytes(path, Ints(1, 88, 0, 0, 300, 200, 0, 0, 7938, 5292, &H464D4520, &H10000, 88 + body.Length, records.Length + 2, 3, 0, 0, 0, 1024, 768, 270, 203).Concat(body).ToArray())
        Dim bmp As New Bitmap(300, 200)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            Call New MetaFileDrawing().DrawMetafile2(g, New RectangleF(0, 0, 96, 96), New SizeF(100, 100), path, False)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Header (frame 100 x 100 pixels), optionally a rectangle 70..90, red brush 1 selected,
    ''' square 10..60 (perEdge points along each edge), end of file.
    ''' </summary>
    Friend Shared Function Emf(Optional perEdge As Integer = 1, Optional withRectangle As Boolean = False) As Byte()
        Dim corners = {New Point(10, 10), New Point(60, 10), New Point(60, 60), New Point(10, 60)}
        Dim n = 4 * perEdge, r = If(withRectangle, 1, 0)
        Dim bytes As New List(Of Byte)
        bytes.AddRange(ints(1, 88, 10, 10, 60, 60, 0, 0, 2646, 2646, &H464D4520, &H10000, 172 + 4 * n + 24 * r, 5 + r, 2, 0, 0, 0, 1024, 768, 270, 203))
        If withRectangle Then bytes.AddRange(ints(43, 24, 70, 70, 90, 90))
        bytes.AddRange(ints(39, 24, 1, 0, &HFF, 0))
        bytes.AddRange(ints(37, 12, 1))
        bytes.AddRange(ints(86, 28 + 4 * n, 0, 0, 0, 0, n))
        For i = 0 To n - 1
            Dim a = corners(i \ perEdge), b = corners((i \ perEdge + 1) Mod 4), k = i Mod perEdge
            bytes.AddRange(BitConverter.GetBytes(CShort(a.X + (b.X - a.X) * k \ perEdge)))
            bytes.AddRange(BitConverter.GetBytes(CShort(a.Y + (b.Y - a.Y) * k \ perEdge)))
        Next
        bytes.AddRange(ints(14, 20, 0, 16, 20))
        Return bytes.ToArray()
    End Function

    Private Shared Function Ints(ParamArray v As Integer()) As IEnumerable(Of Byte)
        Return v.SelectMany(Function(i) BitConverter.GetBytes(i))
    End Function
End Class
