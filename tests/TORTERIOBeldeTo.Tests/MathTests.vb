Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.Math
Imports Xunit

''' <summary>The rules of the geometry module the hit tests and measurements rest on.</summary>
Public Class MathTests
    Private Shared Function P(x As Double, y As Double) As TORTERIOPoint
        Return New TORTERIOPoint(x, y)
    End Function

    Private Shared ReadOnly Square As TORTERIOPoint() = {P(0, 0), P(4, 0), P(4, 4), P(0, 4)}

    <Fact>
    Public Sub DistancesAnglesAndRotation()
        Assert.Equal(5.0, Math.GetDist2d(P(0, 0), P(3, 4)))
        Assert.Equal(0.0, Math.GetDist2d(Nothing, P(3, 4)))
        Assert.Equal(7 * System.Math.PI / 4, Math.AngleFromXAxis(P(0, 0), P(1, -1)), 9)
        Assert.Equal(System.Math.PI, Math.AngleFromXAxis(P(0, 0), P(-2, 0)), 9)
        Dim r = Math.RotateVector(P(1, 1), P(2, 1), System.Math.PI / 2)
        Assert.Equal(1.0, r.X, 9)
        Assert.Equal(2.0, r.Y, 9)
        Assert.Equal(180.0, Math.RadToDegree(System.Math.PI), 9)
    End Sub

    <Fact>
    Public Sub AreasAndPointInArea()
        Assert.Equal(16.0, Math.CalcArea(New ArrayList(Square)))
        Assert.Equal(-1.0, Math.CalcArea(New ArrayList From {P(0, 0), "x", P(1, 1)}))
        Assert.Equal(1, Math.PointInArea(P(2, 2), Square))
        Assert.Equal(0, Math.PointInArea(P(5, 2), Square))
        Assert.True(Math.AreaOverLapArea(Square, {P(3, 3), P(6, 3), P(6, 6), P(3, 6)}))
        Assert.False(Math.AreaOverLapArea(Square, {P(5, 5), P(6, 5), P(6, 6), P(5, 6)}))
    End Sub

    <Fact>
    Public Sub IntersectionsAndOrder()
        Dim x = Math.IntersectionVector(P(0, 0), P(4, 4), P(0, 4), P(4, 0), False, False)
        Assert.Equal(2.0, x.X, 9)
        Assert.Equal(2.0, x.Y, 9)
        Assert.Null(Math.IntersectionVector(P(0, 0), P(1, 1), P(0, 4), P(4, 0), False, False))
        Assert.Equal(2, Math.IntersectionAreaWithArea({P(2, -1), P(2, 2), P(6, 2), P(6, -1)}, Square).Count)
        Assert.True(Math.PointOnLine(P(0, 0), P(4, 4), P(2, 2)))
        Assert.False(Math.PointOnLine(P(0, 0), P(4, 4), P(2, 3)))
        Dim sorted = Math.SortRectanglePoints({P(0, 0), P(2, 0), P(2, 1), P(0, 1)})
        Assert.Equal({"0/1", "0/0", "2/1", "2/0"}, sorted.Select(Function(s) s.X & "/" & s.Y).ToArray())
    End Sub

    <Fact>
    Public Sub NormalDist_SurveyCoordinates()
        ' Coordinates in the millions: the perpendicular from (b, b + 10) meets the diagonal
        ' (b, b)-(b + 10, b + 10) at (b + 5, b + 5).
        Const b As Double = 5000000.3
        Dim foot As TORTERIOPoint = Nothing
        Assert.Equal(System.Math.Sqrt(50), Math.NormalDist(P(b, b), P(b + 10, b + 10), P(b, b + 10), foot), 6)
        Assert.Equal(b + 5, foot.X, 6)
        Assert.Equal(b + 5, foot.Y, 6)
    End Sub
End Class
