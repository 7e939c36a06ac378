Imports System.Drawing
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A document as the plan view sets it up: screen 800 x 600 showing CAD 0..200 x 0..150, so one
''' CAD unit is 4 pixels and CAD (x, y) lies at screen (4x, 600 - 4y).
''' </summary>
Friend Module Plan
    Function NewDoc() As ISHGDocument
        Dim doc As New ISHGDocument()
        doc.SetViewPortScreen(New PointF(0, 600), New PointF(800, 0))
        doc.SetViewPortCAD(New TORTERIOPoint(0, 0), New TORTERIOPoint(200, 150))
        doc.GraphEditmode = True
        Return doc
    End Function

    Function Render(doc As ISHGDocument, Optional grips As Boolean = False) As Bitmap
        Dim bmp As New Bitmap(800, 600)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            doc.Draw(g, True, grips)
        End Using
        Return bmp
    End Function

    ''' <summary>True when some pixel within r pixels of CAD point (x, y) is not white.</summary>
    Function Inked(bmp As Bitmap, x As Double, y As Double, Optional r As Integer = 3) As Boolean
        Dim sx As Integer = CInt(x * 4), sy As Integer = CInt(600 - y * 4)
        For px = System.Math.Max(0, sx - r) To System.Math.Min(799, sx + r)
            For py = System.Math.Max(0, sy - r) To System.Math.Min(599, sy + r)
                If bmp.GetPixel(px, py).ToArgb() <> Color.White.ToArgb() Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>The screen position of CAD (x, y), as the view hands mouse points to hit tests.</summary>
    Function Scr(x As Double, y As Double) As TORTERIOPoint
        Return New TORTERIOPoint(x * 4, 600 - y * 4)
    End Function
End Module
