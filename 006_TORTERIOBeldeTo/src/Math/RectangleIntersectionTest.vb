Namespace Math.RectangleIntersectionTest
    ''' <summary>Four corners of a convex quadrilateral, in order around its edge.</summary>
    Public Class Quadrilateral
        Public ReadOnly Property Corners As PointF()

        Public Sub New(ByVal p1 As PointF, ByVal p2 As PointF, ByVal p3 As PointF, ByVal p4 As PointF)
            Corners = {p1, p2, p3, p4}
        End Sub
    End Class

    ''' <summary>Overlap test of two convex quadrilaterals by separating axes.</summary>
    Public Class IntersectionTest
        ''' <summary>True when the quadrilaterals overlap or touch.</summary>
        Public Shared Function CheckRectRectIntersection(ByVal a As Quadrilateral, ByVal b As Quadrilateral) As Boolean
            Return Not (HasSeparatingEdge(a, b) OrElse HasSeparatingEdge(b, a))
        End Function

        Private Shared Function HasSeparatingEdge(ByVal a As Quadrilateral, ByVal b As Quadrilateral) As Boolean
            For i As Integer = 0 To 3
                Dim p1 As PointF = a.Corners(i)
                Dim p2 As PointF = a.Corners((i + 1) Mod 4)
                ' Normal of the edge p1→p2 as projection axis.
                Dim nx As Double = p2.Y - p1.Y
                Dim ny As Double = p1.X - p2.X
                Dim minA, maxA, minB, maxB As Double
                Project(a, nx, ny, minA, maxA)
                Project(b, nx, ny, minB, maxB)
                If maxA < minB OrElse maxB < minA Then Return True
            Next
            Return False
        End Function

        Private Shared Sub Project(ByVal q As Quadrilateral, ByVal nx As Double, ByVal ny As Double, ByRef min As Double, ByRef max As Double)
            min = Double.MaxValue
            max = Double.MinValue
            For Each p As PointF In q.Corners
                Dim d As Double = p.X * nx + p.Y * ny
                If d < min Then min = d
                If d > max Then max = d
            Next
        End Sub
    End Class
End Namespace
