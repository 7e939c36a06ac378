' Provides 2D geometry helpers for TORTERIOPoint and PointF values: midpoints, distances, angles,
' rotations, segment intersection, point-in-polygon tests, polygon overlap and polygon area. Z
' coordinates are ignored throughout, and new points are built with Z = 0. The composite routines
' are built from the primitives: IntersectionWithArea and NormalDist use IntersectionVector,
' AreaOverLapArea uses PointInArea, and PointInArea uses AngleFromXAxis. Every tolerant comparison
' (CmpVal, CmpBE, CmpPoint, PointOnLine) reads the module-wide PointTol, which the four-argument
' PointOnLine overrides temporarily.
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports System.Drawing


Namespace Math

''' <summary>
''' Inside this module the name Math refers to the module itself, so the framework routines are
''' always written as System.Math.
''' </summary>
Public Module Math

#Region "Constants"
    ''' <summary>
    ''' Far End for IntersectionCalculations
    ''' </summary>
    Private Const FarEnd As Double = 1.7976931348623157E+308
    ''' <summary>
    ''' Near End for IntersectionCalculations
    ''' </summary>
    Private Const NearEnd As Double = 0.001
    ''' <summary>
    ''' Center for Angel Calculations
    ''' </summary>
    Private Const MaxCenterAngle As Double = 0.8975979010256552

    ''' <summary>
    ''' Multiplying PI by Radiant gives 180, and InvRadiant is its reciprocal, so DegreeToRad(180)
    ''' gives PI.
    ''' </summary>
    Private Const Radiant As Double = 57.29577951308232
    Private Const InvRadiant As Double = 0.017453292519943295

#End Region
#Region "Properties"
    'Tolerance for Point calculations
    Private PointTol As Double = 1.0E-03
#End Region


#Region "! Math Methods !"
    'gibt den Mittelpunkt einer Linie zurück
    Public Function GetMidPoint(ByRef Pnt1 As TORTERIOPoint, ByRef Pnt2 As TORTERIOPoint) As TORTERIOPoint
        ' The Z of the result is always 0, whatever Z the inputs have; the ByRef arguments are
        ' only read.
        Return New TORTERIOPoint((Pnt1.X + Pnt2.X) / 2, (Pnt1.Y + Pnt2.Y) / 2, 0)
    End Function

    Public Function PointNormalDist(ByVal P1 As PointF, ByVal PointRotation As Double, ByVal dist As Double) As PointF
        Dim res As PointF
        ' Moves P1 by dist along the direction PointRotation + 90°. For P1 (1,1), rotation 0 and
        ' dist 2 the result is about (1,3); a negative dist lands on the opposite side. The result
        ' is narrowed to Single.
        res = New PointF(CSng(P1.X + dist * System.Math.Cos(PointRotation + System.Math.PI / 2)), CSng(P1.Y + dist * System.Math.Sin(PointRotation + System.Math.PI / 2)))
        Return res
    End Function

    Public Function PointNormalDist(ByVal P1 As TORTERIOPoint, ByVal PointRotation As Double, ByVal dist As Double) As TORTERIOPoint
        Dim res As TORTERIOPoint
        ' Same offset as the PointF overload, but kept in Double precision.
        res = New TORTERIOPoint(P1.X + dist * System.Math.Cos(PointRotation + System.Math.PI / 2), P1.Y + dist * System.Math.Sin(PointRotation + System.Math.PI / 2))
        Return res
    End Function

    'Berechnet die Distant zwischen 2 Punkten
    Public Function GetDist2d(ByRef P1 As TORTERIOPoint, ByRef P2 As TORTERIOPoint) As Double
        ' Returns 0 when either point is Nothing; under On Error Resume Next, any failure inside
        ' also leaves the result at 0.
        On Error Resume Next
        GetDist2d = 0
        If Not P1 Is Nothing AndAlso Not P2 Is Nothing Then
            GetDist2d = System.Math.Sqrt((P2.X - P1.X) ^ 2 + (P2.Y - P1.Y) ^ 2)
        End If
        On Error GoTo 0
    End Function

    'Berechnet die Distant zwischen 2 Punkten
    Public Function GetDist2d_sincos(ByRef P1 As TORTERIOPoint, ByRef P2 As TORTERIOPoint) As Double
        On Error Resume Next
        GetDist2d_sincos = 0
        Dim XDiff As Double = P2.X - P1.X
        Dim YDiff As Double = P2.Y - P1.Y

        ' Zero differences are handled separately because sin(atan(0)) is 0 and would make the
        ' general formula divide by zero.
        If XDiff = 0 Then
            GetDist2d_sincos = System.Math.Abs(YDiff)
        Else
            If YDiff = 0 Then
                GetDist2d_sincos = System.Math.Abs(XDiff)
            Else
                ' Uses |dy / sin(atan(dy/dx))|. For (0,0)-(3,4), sin(atan(4/3)) = 0.8 and 4 / 0.8
                ' = 5, the same result as GetDist2d.
                GetDist2d_sincos = System.Math.Abs(YDiff / System.Math.Sin(System.Math.Atan(YDiff / XDiff)))
            End If
        End If

        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Shoelace area as the sum of x_i * (y_prev - y_next) / 2, with the last vertex wrapping to
    ''' the first. Unit square (0,0),(1,0),(1,1),(0,1): terms -1, -1, 0, so the sum is -2 and the
    ''' area is 1. Returns 0 for an empty list and -1 if any step raises, such as an item that is
    ''' not a TORTERIOPoint.
    ''' </summary>
    Public Function CalcArea(ByVal tVertizes As ArrayList) As Double
        Dim Summ As Double = 0
        Dim o As Integer
        Dim x_diff As Double
        Dim y_diffLast As Double
        Dim y_diffNext As Double
        Dim spX As Double
        Dim spY As Double

        ' For an empty list this returns 0. With a single vertex the loop never runs, so the area
        ' is 0.
        If tVertizes.Count > 0 Then
            Err.Clear()
            On Error GoTo FError

            spX = CType(tVertizes.Item(0), TORTERIOPoint).X
            ' o is still 0 here, so both reference coordinates come from the first vertex.
            spY = CType(tVertizes.Item(o), TORTERIOPoint).Y

            ' All coordinates are taken relative to the first vertex. The first vertex's own term
            ' therefore has x_diff 0 and can be left out of the loop.
            For o = 1 To tVertizes.Count - 1
                If o = tVertizes.Count - 1 Then
                    x_diff = CType(tVertizes.Item(o), TORTERIOPoint).X - spX
                    y_diffLast = CType(tVertizes.Item(o - 1), TORTERIOPoint).Y - spY
                    ' The last vertex's next neighbour wraps around to the first vertex.
                    y_diffNext = CType(tVertizes.Item(0), TORTERIOPoint).Y - spY
                Else
                    x_diff = CType(tVertizes.Item(o), TORTERIOPoint).X - spX
                    y_diffLast = CType(tVertizes.Item(o - 1), TORTERIOPoint).Y - spY
                    y_diffNext = CType(tVertizes.Item(o + 1), TORTERIOPoint).Y - spY
                End If
                Summ = Summ + x_diff * (y_diffLast - y_diffNext)
            Next o

            CalcArea = System.Math.Abs(Summ / 2)

' A normal run also falls through to this label. Err.Number is 0 in that case, so the computed
' area is kept.
FError:
            If Err.Number <> 0 Then
                Err.Clear()
                CalcArea = -1
            End If
            On Error GoTo 0
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Winding-angle test: it sums the signed angle changes seen from tPoint while walking the
    ''' vertices. It returns 1 when the sum is a nonzero even multiple of PI and 0 otherwise. An
    ''' empty array gives 0.
    ''' </summary>
    Public Function PointInArea(ByVal tPoint As TORTERIOPoint, ByVal tVertizes() As TORTERIOPoint) As Integer
        Dim AngleSumm As Double
        Dim i As Integer
        Dim AngleChange(1) As Double
        Dim AngleChangeTemp As Double
        AngleSumm = 0
        ReDim AngleChange(tVertizes.Length - 1)
        For i = 0 To tVertizes.Length - 1
            ' Writes each vertex's direction from tPoint into its TempDbl. This overwrites that
            ' field on the caller's points, and the second loop reads it back.
            tVertizes(i).TempDbl = Math.AngleFromXAxis(tPoint, tVertizes(i))
        Next
        For i = 0 To tVertizes.Length - 1
            If i = tVertizes.Length - 1 Then
                AngleChangeTemp = tVertizes(0).TempDbl - tVertizes(i).TempDbl
                AngleChange(i) = AngleChangeTemp
            Else
                AngleChange(i) = tVertizes(i + 1).TempDbl - tVertizes(i).TempDbl
            End If
            ' Brings each step into (-PI, PI], so every change is the shorter signed turn between
            ' neighbouring directions.
            If AngleChange(i) <= -System.Math.PI Then
                AngleChange(i) += System.Math.PI * 2
            End If
            If AngleChange(i) > System.Math.PI Then
                AngleChange(i) -= System.Math.PI * 2
            End If
            AngleSumm += AngleChange(i)
        Next
        ' For the unit square and point (0.5,0.5), the directions are 5PI/4, 7PI/4, PI/4 and
        ' 3PI/4. Each step normalises to PI/2, so the sum is 2PI, which becomes 2 after this
        ' division.
        AngleSumm /= System.Math.PI
        If System.Math.Abs(AngleSumm) < 0.01 Then  'result = "outside"
            PointInArea = 0
        ElseIf System.Math.Abs(System.Math.Round(AngleSumm, 6)) Mod 2 < 0.01 Then 'result = "insideperimiter"
            PointInArea = 1
        Else
            PointInArea = 0
        End If
    End Function

    Public Function AngleFromXAxis(ByVal p1 As TORTERIOPoint, ByVal p2 As TORTERIOPoint) As Double
        Dim Angle As Double
        Dim XDiff As Double = p2.X - p1.X
        Dim YDiff As Double = p2.Y - p1.Y
        Dim TanAng As Double

        ' The arctangent is only taken when XDiff is nonzero. The vertical cases are covered by
        ' the explicit branches below.
        If XDiff <> 0 Then
            TanAng = System.Math.Atan(YDiff / XDiff)
        End If

        ' Gives the direction of p2 seen from p1, in [0, 2PI). XDiff > 0 with YDiff = 0, and
        ' coinciding points, match no branch and leave Angle at its default of 0. Example: p1
        ' (0,0), p2 (-1,-1) gives atan(1) + PI = 5PI/4.
        If XDiff = 0 And YDiff > 0 Then
            Angle = System.Math.PI / 2
        ElseIf XDiff = 0 And YDiff < 0 Then
            Angle = 3 * System.Math.PI / 2
        ElseIf YDiff = 0 And XDiff < 0 Then
            Angle = System.Math.PI
        ElseIf XDiff > 0 And YDiff > 0 Then
            Angle = TanAng
        ElseIf XDiff < 0 And YDiff > 0 Then
            Angle = TanAng + System.Math.PI
        ElseIf XDiff < 0 And YDiff < 0 Then
            Angle = TanAng + System.Math.PI
        ElseIf XDiff > 0 And YDiff < 0 Then
            Angle = TanAng + 2 * System.Math.PI
        End If
        AngleFromXAxis = Angle
    End Function
    ''' <summary>
    ''' Same quadrant logic as AngleFromXAxis, but for PointF inputs.
    ''' </summary>
    Public Function AngleFromXAxisPointF(ByVal p1 As PointF, ByVal p2 As PointF) As Double
        Dim Angle As Double
        Dim XDiff As Double = p2.X - p1.X
        Dim YDiff As Double = p2.Y - p1.Y
        Dim TanAng As Double
        If XDiff <> 0 Then
            TanAng = System.Math.Atan(YDiff / XDiff)
        End If

        If XDiff = 0 And YDiff > 0 Then
            Angle = System.Math.PI / 2
        ElseIf XDiff = 0 And YDiff < 0 Then
            Angle = 3 * System.Math.PI / 2
        ElseIf YDiff = 0 And XDiff < 0 Then
            Angle = System.Math.PI
        ElseIf XDiff > 0 And YDiff > 0 Then
            Angle = TanAng
        ElseIf XDiff < 0 And YDiff > 0 Then
            Angle = TanAng + System.Math.PI
        ElseIf XDiff < 0 And YDiff < 0 Then
            Angle = TanAng + System.Math.PI
        ElseIf XDiff > 0 And YDiff < 0 Then
            Angle = TanAng + 2 * System.Math.PI
        End If
        AngleFromXAxisPointF = Angle
    End Function


    ''' <summary>
    ''' Intersects line g11-g12 (parameter ub) with line g21-g22 (parameter ua). Ext1 and Ext2 drop
    ''' the [0,1] range check on the first or second line, and the result is Nothing when there is
    ''' no hit. Example: (0,0)-(2,0) against (1,-1)-(1,1) gives dnu 2, nu 1, ua 0.5, ub 0.5, so the
    ''' hit is (1,0).
    ''' </summary>
    Public Function IntersectionVector(ByVal g11 As TORTERIOPoint, ByVal g12 As TORTERIOPoint, ByVal g21 As TORTERIOPoint, ByVal g22 As TORTERIOPoint, _
                                       Optional ByVal Ext1 As Boolean = True, Optional ByVal Ext2 As Boolean = False, Optional ByVal GetEndpoints As Boolean = True) As TORTERIOPoint
        Dim res As TORTERIOPoint = Nothing
        Dim xres, yres As Double
        Dim ua, ub, nu, dnu As Double
        Dim IncludeEndPoint As Boolean
        ' Solving by dividing through the first line's X extent is only attempted when that extent
        ' is larger than NearEnd.
        If System.Math.Abs(g12.X - g11.X) > NearEnd Then
            ' A dnu of 0 means the lines are parallel in this formulation, so the solve is retried
            ' by dividing through Y instead.
            dnu = (g22.Y - g21.Y) - ((g12.Y - g11.Y) * ((g22.X - g21.X) / (g12.X - g11.X)))
            If dnu <> 0 Then
                nu = (g11.Y - g21.Y) + ((g12.Y - g11.Y) * ((g21.X - g11.X) / (g12.X - g11.X)))
                ua = nu / dnu
                ub = ((g21.X - g11.X) / (g12.X - g11.X)) + ((g22.X - g21.X) * ua / (g12.X - g11.X))
            Else
                IncludeEndPoint = True
            End If
        Else
            IncludeEndPoint = True
        End If
        ' Fallback solve that divides by the first line's Y extent. If that extent is 0 as well,
        ' or the lines are still parallel, the result is no intersection.
        If IncludeEndPoint AndAlso ((g12.Y - g11.Y) <> 0) Then
            dnu = ((g22.X - g21.X) - ((g12.X - g11.X) * ((g22.Y - g21.Y) / (g12.Y - g11.Y))))
            If dnu <> 0 Then
                nu = ((g11.X - g21.X) + ((g12.X - g11.X) * ((g21.Y - g11.Y) / (g12.Y - g11.Y))))
                ua = nu / dnu
                ub = ((g21.Y - g11.Y) / (g12.Y - g11.Y)) + ((g22.Y - g21.Y) * ua / (g12.Y - g11.Y))
            Else
                GoTo Keinschnitt
            End If
        ElseIf IncludeEndPoint AndAlso ((g12.Y - g11.Y) = 0) Then
            GoTo Keinschnitt
        End If
        ' Both parameters get a slack of 0.0001, so hits exactly on a segment end are not lost to
        ' rounding.
        If ((ub >= -0.0001 And ub <= 1.0001) OrElse Ext1) AndAlso ((ua >= -0.0001 And ua <= 1.0001) OrElse Ext2) Then
            ' The point is rebuilt on the first line from ub. The second line's parameter ua is
            ' only used in the range test.
            xres = g11.X + ((g12.X - g11.X) * ub)
            yres = g11.Y + ((g12.Y - g11.Y) * ub)
            res = New TORTERIOPoint(xres, yres, 0)
        Else
            GoTo Keinschnitt
        End If
Keinschnitt:
        If Not res Is Nothing Then
            ' Rebuilds the point through the four-argument constructor, which also carries
            ' res.Rotation.
            res = New TORTERIOPoint(res.X, res.Y, res.Z, res.Rotation)
        End If
        Return res
    End Function


    ''' <summary>
    ''' Finds where segment tLine(0)-tLine(1) first crosses the polygon border, measured from
    ''' tLine(0). Returns Nothing when there is no crossing.
    ''' </summary>
    Public Function IntersectionWithArea(ByVal tLine() As TORTERIOPoint, ByVal Area() As TORTERIOPoint) As TORTERIOPoint
        Dim i As Integer
        Dim SchnittPnt As TORTERIOPoint
        Dim tSchnitt As TORTERIOPoint = Nothing
        Dim tDist As Double = Math.FarEnd
        Dim Dist As Double
        For i = 0 To Area.Length - 1
            ' Both segments are treated as bounded. The Mod wrap adds the closing edge from the
            ' last vertex back to the first.
            SchnittPnt = Math.IntersectionVector(tLine(0), tLine(1), Area(i), Area((i + 1) Mod Area.Length), False, False, False)
            ' Hits that coincide with either end of tLine (within PointTol) are skipped, so a line
            ' that starts on the border does not report its own start point.
            If Not SchnittPnt Is Nothing AndAlso Not CmpPoint(SchnittPnt, tLine(0)) AndAlso Not CmpPoint(SchnittPnt, tLine(1)) Then
                Dist = GetDist2d(tLine(0), SchnittPnt)
                ' tDist starts at FarEnd, so the first accepted hit always wins; after that only
                ' nearer hits replace it.
                If Dist < tDist Then
                    tDist = Dist
                    tSchnitt = SchnittPnt
                End If
            End If
        Next
        Return tSchnitt
    End Function

    Public Function IntersectionAreaWithArea(ByVal areaOne() As TORTERIOPoint, ByVal areaTwo() As TORTERIOPoint) As List(Of TORTERIOPoint)
        Dim intersection As TORTERIOPoint
        Dim result As New List(Of TORTERIOPoint)
        ' Gives at most one point per edge of areaOne: the border crossing with areaTwo that lies
        ' nearest to that edge's start point.
        For i = 0 To areaOne.Length - 1
            Dim pntArray(1) As TORTERIOPoint
            pntArray(0) = areaOne(i)
            If i = areaOne.Length - 1 Then
                pntArray(1) = areaOne(0)
            Else
                pntArray(1) = areaOne(i + 1)
            End If
            intersection = IntersectionWithArea(pntArray, areaTwo)
            If Not intersection Is Nothing Then
                result.Add(intersection)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Scores a point by its smallest distance to the polygon outline: each vertex distance,
    ''' replaced by the perpendicular distance to the next edge when the foot of that perpendicular
    ''' lies on the edge. An empty array returns FarEnd.
    ''' </summary>
    Public Function GetPntBewertung(ByVal tPnt As TORTERIOPoint, ByVal tVerts() As TORTERIOPoint) As Double
        Dim Dist As Double
        Dim tDist As Double = Math.FarEnd
        Dim n As Double
        Dim p As TORTERIOPoint
        For i = 0 To tVerts.Length - 1
            Dist = GetDist2d(tPnt, tVerts(i))
            p = New TORTERIOPoint(0, 0, 0)
            ' p is overwritten through ByRef. NormalDist sets it to Nothing whenever it returns
            ' -1, so the check below keeps negative n out of the minimum.
            n = NormalDist(tVerts(i), tVerts((i + 1) Mod tVerts.Length), tPnt, p)
            If Not p Is Nothing AndAlso PointOnLine(tVerts(i), tVerts((i + 1) Mod tVerts.Length), p) Then
                If n < Dist Then
                    Dist = n
                End If
            End If
            If Dist < tDist Then
                tDist = Dist
            End If
        Next
        Return tDist
    End Function


    ''' <summary>
    ''' Counts directions through tPnt along which tPnt lies roughly midway between the polygon
    ''' borders crossed on either side, which makes it a centrality score.
    ''' </summary>
    Public Function GetPntBewertung3(ByVal tPnt As TORTERIOPoint, ByVal tVerts() As TORTERIOPoint, ByVal tAngCount As Integer) As Integer
        Dim AnzahlVonPunkten As Integer = 0

        Dim areaExtends() As Double = GetAreaExtents(tVerts)

        Dim scanRadius As Double
        Dim startPointA As TORTERIOPoint = New TORTERIOPoint(areaExtends(0), areaExtends(1), 0)
        Dim startPointE As TORTERIOPoint = New TORTERIOPoint(areaExtends(2), areaExtends(3), 0)

        ' A ray three times the bounding-box diagonal is long enough to leave the polygon from any
        ' point inside its extents.
        scanRadius = Math.GetDist2d(startPointA, startPointE) * 3
        ' tAngCount aufrunden auf eine gerade Zahl
        If ((tAngCount Mod 2) <> 0) Then
            tAngCount = tAngCount + 1
        End If
        ' An odd count is raised to the next even number. Example: 5 becomes 6, so deltaAng = PI/3
        ' and i runs from 0 to 3.
        Dim deltaAng As Double = System.Math.PI * 2 / tAngCount

        Dim linePoints1(2) As TORTERIOPoint
        Dim linePoints2(2) As TORTERIOPoint
        Dim point1 As TORTERIOPoint = New TORTERIOPoint(tPnt.X + scanRadius, tPnt.Y, tPnt.Z)
        Dim point2 As TORTERIOPoint = New TORTERIOPoint(tPnt.X - scanRadius, tPnt.Y, tPnt.Z)

        Dim pnt3 As TORTERIOPoint
        Dim pnt4 As TORTERIOPoint

        Dim PntNumber As Integer = 0
        Dim pntlinedist As Double
        Dim ptdist As Double
        ' The loop is inclusive, so tAngCount/2 + 1 directions are tested. The last one is rotated
        ' by PI and mirrors the i = 0 pair.
        For i As Integer = 0 To CInt(tAngCount / 2)
            pnt3 = Math.RotateVector(tPnt, point1, i * deltaAng)
            pnt4 = Math.RotateVector(tPnt, point2, i * deltaAng)
            linePoints1(0) = tPnt
            linePoints1(1) = pnt3
            linePoints2(0) = tPnt
            linePoints2(1) = pnt4
            ' Each half-ray is clipped to the nearest border crossing. A direction only counts
            ' when both halves hit the border.
            pnt3 = IntersectionWithArea(linePoints1, tVerts)
            pnt4 = IntersectionWithArea(linePoints2, tVerts)
            If Not pnt3 Is Nothing AndAlso Not pnt4 Is Nothing Then
                pntlinedist = GetDist2d(pnt4, pnt3)
                ptdist = GetDist2d(tPnt, pnt4)
                ' Counts the direction when tPnt lies between 40% and 60% of the way along the
                ' chord between the two hits.
                If ptdist > pntlinedist * 0.4 AndAlso ptdist < pntlinedist * 0.6 Then
                    PntNumber = PntNumber + 1
                End If
            End If
        Next
        Return PntNumber
    End Function

    ''' <summary>
    ''' Returns the perpendicular distance from Pnt to segment gp1-gp2 and writes the foot into
    ''' vPoint. It returns -1 and sets vPoint to Nothing when no foot lies on the segment.
    ''' </summary>
    Public Function NormalDist(ByRef gp1 As TORTERIOPoint, ByRef gp2 As TORTERIOPoint, ByRef Pnt As TORTERIOPoint, ByRef vPoint As TORTERIOPoint) As Double
        Dim normalPoint As TORTERIOPoint
        Dim segmentAngle As Double
        segmentAngle = AngleFromXAxis(gp1, gp2)
        ' A helper point 1 unit perpendicular to the segment's direction, so Pnt-normalPoint is the normal
        ' line.
        normalPoint = PointNormalDist(Pnt, segmentAngle, 1)
        ' The normal through Pnt is unbounded (Ext1 True), while the segment keeps its [0,1] range
        ' (Ext2 False).
        vPoint = IntersectionVector(Pnt, normalPoint, gp1, gp2, True, False, False)
        If Not vPoint Is Nothing Then
            ' The foot is checked again with the point tolerance, because the intersection allows
            ' slack on its parameters.
            If PointOnLine(gp1, gp2, vPoint) Then
                Return GetDist2d(Pnt, vPoint)
            Else
                vPoint = Nothing
                Return -1
            End If
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' PointTol is module-wide, so every comparer called during this check uses Tolerance. The old
    ''' value is put back afterwards, and any exception makes the result False.
    ''' </summary>
    Public Function PointOnLine(ByVal g1 As TORTERIOPoint, ByVal g2 As TORTERIOPoint, ByVal Pnt As TORTERIOPoint, ByVal Tolerance As Double) As Boolean
        Dim oldTol As Double = PointTol
        PointTol = Tolerance
        Try
            PointOnLine = PointOnLine(g1, g2, Pnt)
        Catch ex As Exception
            'keine exception auslösen!
        End Try
        PointTol = oldTol
    End Function

    Public Function PointOnLine(ByVal g1 As TORTERIOPoint, ByVal g2 As TORTERIOPoint, ByVal Pnt As TORTERIOPoint) As Boolean
        ' First rejects points outside the segment's bounding box widened by PointTol.
        If CmpBE(g1.X, g2.X, Pnt.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then  'Bereich der Linie
            Dim m1, m2 As Double
            ' Double division does not raise here: a vertical segment gives an infinite slope.
            ' Example: g1 (0,0), g2 (2,2), Pnt (1,1) give m1 = m2 = 1, so the point is on the
            ' line.
            m1 = (g2.Y - g1.Y) / (g2.X - g1.X)
            m2 = (Pnt.Y - g1.Y) / (Pnt.X - g1.X)
            'm1 ist die Steigung der Linie
            'm2 ist die Steigung der Linie <g1.Pnt>
            If CmpVal(m1, m2) OrElse Double.IsInfinity(m1) AndAlso Double.IsInfinity(m2) Then  'wenn die Steigungen gleich bis auf eine tolerierte abweichung, auf der Linie
                Return True
            ElseIf CmpVal(g1.X, g2.X) AndAlso CmpVal(Pnt.X, g2.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
                Return True
            ElseIf CmpVal(g1.Y, g2.Y) AndAlso CmpVal(Pnt.Y, g2.Y) AndAlso CmpBE(g1.X, g2.X, Pnt.X) Then
                Return True
            Else
                ' As a last resort, a point matching either endpoint still counts as on the line.
                Return CmpPoint(g1, Pnt) OrElse CmpPoint(g2, Pnt)
            End If
        Else
            Return False
        End If
    End Function


    'Vergleich von Werten mit Toleranz
    Public Function CmpBE(ByVal Val1 As Double, ByVal Val2 As Double, ByVal CheckVal As Double) As Boolean
        ' True when CheckVal lies strictly between Val1 and Val2, in either order, with the range
        ' widened by PointTol on both ends.
        If Val1 < Val2 Then
            If CheckVal > Val1 - PointTol AndAlso CheckVal < Val2 + PointTol Then
                Return True
            Else
                Return False
            End If
        Else
            If CheckVal < Val1 + PointTol AndAlso CheckVal > Val2 - PointTol Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Public Function CmpVal(ByVal Val1 As Double, ByVal Val2 As Double) As Boolean
        ' True when the two values differ by strictly less than PointTol.
        If Val1 > Val2 - PointTol AndAlso Val1 < Val2 + PointTol Then
            Return True
        Else
            Return False
        End If
    End Function

    'Vergleich von 2 Punkten
    Public Function CmpPoint(ByVal Pnt1 As TORTERIOPoint, ByVal Pnt2 As TORTERIOPoint) As Boolean
        Return CmpPoint(Pnt1, Pnt2, PointTol)
    End Function

    Public Function CmpPoint(ByVal Pnt1 As TORTERIOPoint, ByVal Pnt2 As TORTERIOPoint, ByVal tol As Double) As Boolean
        ' Compares X and Y within an inclusive ±tol box and ignores Z.
        Return Pnt1.X - tol <= Pnt2.X AndAlso Pnt1.X + tol >= Pnt2.X AndAlso Pnt1.Y - tol <= Pnt2.Y AndAlso Pnt1.Y + tol >= Pnt2.Y
    End Function

    'Gibt Extremwerte eines Vertex Arrays zurück (xmin,ymin,xmax,ymax)
    Public Function GetAreaExtents(ByRef Vertizes() As TORTERIOPoint) As Double()
        ' Minimum and maximum start at the extreme doubles, so the first vertex always replaces
        ' them.
        Dim tmpPntMin As New TORTERIOPoint(FarEnd, FarEnd, 0)
        Dim tmpPntMax As New TORTERIOPoint(Double.MinValue, Double.MinValue, 0)
        ' The array has five slots; only indexes 0 to 3 are filled. A null array or one with fewer
        ' than two points returns all zeros.
        Dim tmpAreaExtents(4) As Double
        If Not Vertizes Is Nothing Then
            If Vertizes.Length > 1 Then
                For Each Pnt As TORTERIOPoint In Vertizes
                    If Pnt.X < tmpPntMin.X Then tmpPntMin.X = Pnt.X
                    If Pnt.Y < tmpPntMin.Y Then tmpPntMin.Y = Pnt.Y
                    If Pnt.X > tmpPntMax.X Then tmpPntMax.X = Pnt.X
                    If Pnt.Y > tmpPntMax.Y Then tmpPntMax.Y = Pnt.Y
                Next

                tmpAreaExtents.SetValue(tmpPntMin.X, 0)
                tmpAreaExtents.SetValue(tmpPntMin.Y, 1)
                tmpAreaExtents.SetValue(tmpPntMax.X, 2)
                tmpAreaExtents.SetValue(tmpPntMax.Y, 3)
            End If
        End If
        Return tmpAreaExtents
    End Function

    Public Function RotateVector(ByVal FixPoint As TORTERIOPoint, ByVal Varpoint As TORTERIOPoint, ByVal Angle As Double) As TORTERIOPoint
        ' Rotates Varpoint about FixPoint by Angle radians. In a Y-up system this turns
        ' counter-clockwise: (1,0) about the origin by PI/2 gives about (0,1). The result has Z =
        ' 0.
        Dim tPnt As New TORTERIOPoint(Varpoint.X - FixPoint.X, Varpoint.Y - FixPoint.Y, 0)
        Try
            Dim tX, tY As Double
            tX = tPnt.X
            tY = tPnt.Y
            tPnt.X = tX * System.Math.Cos(Angle) - tY * System.Math.Sin(Angle)
            tPnt.Y = tX * System.Math.Sin(Angle) + tY * System.Math.Cos(Angle)
            tPnt.X += FixPoint.X
            tPnt.Y += FixPoint.Y
        Catch ex As Exception

        End Try
        RotateVector = tPnt
    End Function

    Public Function RotateVector(ByVal FixPoint As PointF, ByVal Varpoint As PointF, ByVal Angle As Double) As PointF
        ' Same rotation for PointF, with each coordinate narrowed to Single.
        Dim tPnt As New PointF(Varpoint.X - FixPoint.X, Varpoint.Y - FixPoint.Y)
        Try
            Dim tX, tY As Double
            tX = tPnt.X
            tY = tPnt.Y
            tPnt.X = CSng(tX * System.Math.Cos(Angle) - tY * System.Math.Sin(Angle))
            tPnt.Y = CSng(tX * System.Math.Sin(Angle) + tY * System.Math.Cos(Angle))
            tPnt.X += FixPoint.X
            tPnt.Y += FixPoint.Y
        Catch ex As Exception

        End Try
        RotateVector = tPnt
    End Function

    Public Function RotatePoints(ByVal fixPoint As PointF, ByVal points() As PointF, angleRad As Double) As PointF()
        ' Writes the rotated points back into the passed array, so the caller's array changes and
        ' the same array is returned.
        For i = 0 To points.Length - 1
            points(i) = RotateVector(fixPoint, points(i), angleRad)
        Next
        Return points
    End Function


    Public Function PointOnArea(ByVal Area() As TORTERIOPoint, ByVal pnt As TORTERIOPoint) As Boolean
        Dim isOnArea As Boolean = False
        ' Tests the segments between consecutive array entries and stops at the first one that
        ' contains pnt.
        For i = 0 To Area.Length - 2
            If PointOnLine(Area(i), Area(i + 1), pnt) Then
                isOnArea = True
                Exit For
            End If
        Next
        Return isOnArea
    End Function

    Public Function LineOnArea(ByVal Area As ISHGPolyLine, ByVal p1 As ISHGPoint, ByVal p2 As ISHGPoint) As Boolean
        Dim isOnArea As Boolean = False
        For i = 0 To Area.Points.Length - 2
            ' True when p1 matches vertex i of the polyline and p2 matches the vertex before or
            ' after it, so the segment lies on an edge in either direction.
            If CmpPoint(p1, Area.Points(i)) AndAlso _
                ((i > 0 AndAlso CmpPoint(p2, Area.Points(i - 1))) OrElse CmpPoint(p2, Area.Points(i + 1))) Then
                isOnArea = True
            End If
        Next
        Return isOnArea
    End Function

    Public Function AreaOverLapArea(ByVal Area1 As ISHGPolyLine, ByVal Area2 As ISHGPolyLine) As Boolean
        Return Math.AreaOverLapArea(Area1.Points, Area2.Points)
    End Function

    Public Function AreaOverLapArea(ByVal Area1() As TORTERIOPoint, ByVal Area2() As TORTERIOPoint) As Boolean
        Dim overlaps As Boolean = False
        For i = 0 To Area1.Length - 2
            ' Checks each vertex of Area1 and each edge midpoint against Area2. The midpoints
            ' catch edges that cross Area2 even when neither end of the edge lies inside it.
            If PointInArea(Area1(i), Area2) <> 0 OrElse PointInArea(Math.GetMidPoint(Area1(i), Area1(i + 1)), Area2) <> 0 Then
                overlaps = True
                Exit For
            End If
        Next
        ' The last vertex is tested separately because the loop above stops one vertex short.
        If PointInArea(Area1(Area1.Length - 1), Area2) <> 0 Then
            Return True
        End If
        If Not overlaps Then
            ' Repeats the same test with the roles swapped, for the case where Area2 lies inside
            ' Area1.
            For i = 0 To Area2.Length - 2
                If PointInArea(Area2(i), Area1) <> 0 OrElse PointInArea(Math.GetMidPoint(Area2(i), Area2(i + 1)), Area1) <> 0 Then
                    overlaps = True
                    Exit For
                End If
            Next
            If PointInArea(Area2(Area2.Length - 1), Area1) <> 0 Then
                Return True
            End If
            If Not overlaps Then
                ' Finally counts touching: any vertex of Area1 that lies on Area2's border.
                For Each pnt As TORTERIOPoint In Area1
                    If PointOnArea(Area2, pnt) Then
                        overlaps = True
                        Exit For
                    End If
                Next
            End If
        End If
        Return overlaps
    End Function


    Public Function LinesOnPoly(ByVal tPoly As ISHGPolyLine, ByVal tLines As List(Of ISHGPolyLine)) As List(Of ISHGPolyLine)
        Try
            Dim tListofLines As New List(Of ISHGPolyLine)
            For Each line As ISHGPolyLine In tLines
                For j = 0 To line.Points.Length - 2
                    ' Each matching segment becomes a new two-point polyline with a fresh Guid
                    ' string as its first argument. Any exception makes the whole call return
                    ' Nothing.
                    If LineOnArea(tPoly, line.Points(j), line.Points(j + 1)) Then
                        Dim tLine(1) As TORTERIOPoint

                        tLine(0) = line.Points(j)
                        tLine(1) = line.Points(j + 1)

                        tListofLines.Add(New ISHGPolyLine(Guid.NewGuid.ToString, tLine, False))
                    End If
                Next
            Next
            Return tListofLines
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Public Function PolysIntPoly(ByVal tPoly As ISHGPolyLine, ByVal tPolys As List(Of ISHGPolyLine)) As List(Of ISHGPolyLine)

        Try
            Dim tListofLines As New List(Of ISHGPolyLine)
            For Each line As ISHGPolyLine In tPolys
                ' Returns the overlapping polylines themselves, not copies. Any exception returns
                ' Nothing.
                If AreaOverLapArea(line, tPoly) Then
                    tListofLines.Add(line)
                End If
            Next
            Return tListofLines
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function RadToDegree(ByVal rad As Double) As Double
        Return rad * Radiant
    End Function

    Public Function DegreeToRad(ByVal degree As Double) As Double
        Return degree * InvRadiant
    End Function

    ''' <summary>
    ''' Orders four rectangle corners as pairs by X, with the larger Y first in each pair. The list
    ''' needs at least four points, or the index accesses below fail.
    ''' </summary>
    Public Function SortRectanglePoints(ByVal Points() As TORTERIOPoint) As List(Of TORTERIOPoint)
        Dim result = New List(Of TORTERIOPoint)

        For Each p As TORTERIOPoint In Points
            ' Rounds the caller's points in place to 4 decimals, which keeps tiny coordinate
            ' differences out of the comparisons.
            p.X = System.Math.Round(p.X, 4)
            p.Y = System.Math.Round(p.Y, 4)
        Next


        For Each p As TORTERIOPoint In Points
            If result.Count = 0 Then
                result.Add(p)
            Else
                ' A point whose X is at most the current first X goes to the front; any other
                ' point is appended. Example: (0,0),(0,1),(1,1),(1,0) gives
                ' (0,1),(0,0),(1,1),(1,0).
                If p.X <= result(0).X Then
                    result.Insert(0, p)
                Else
                    result.Add(p)
                End If
            End If
        Next
        ' Puts the higher Y first within the first pair and, below, within the second pair. The
        ' example above already satisfies this, so it stays unchanged.
        If result(0).Y < result(1).Y Then
            Dim tmp = result(1)
            result(1) = result(0)
            result(0) = tmp
        End If
        If result(2).Y < result(3).Y Then
            Dim tmp = result(2)
            result(2) = result(3)
            result(3) = tmp
        End If
        Return result
    End Function
#End Region


End Module
End Namespace
