' Models a circular arc in a document, stored as center, radius, start angle and sweep angle in
' degrees, with optional start and end points. Every geometry setter calls SetAEInfo before it
' writes the new value. The Filled setter also asks the document to redraw. Draw maps the arc to
' screen space through the document transform and an optional Matrix, and it takes a point-based
' path only when both start and end points are set. Selection adds a center grip keyed by the name
' plus "CIRC_0", and MoveGripPoint moves the center or changes the radius, then repositions any
' radial grips stored under the same key scheme.
Imports System.ComponentModel
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGEnums
Imports System.Runtime.Serialization
Imports System.Security.Permissions

Namespace TORTERIOGraphObjects
    <Serializable()>
    Public Class ISHGArc
        Inherits ISHGBase
        Implements ISerializable
        Implements IGripPointMove
        Implements ISnapPointPopulate
        Implements IDeserializationCallback 'Serializable

#Region "Privates"


        ''' <summary>
        ''' Radius in world units; Draw converts it to pixels with TransformDist2d and truncates it
        ''' to an Integer.
        ''' </summary>
        Private pRadius As Double
        ''' <summary>
        ''' Angles are in degrees, the unit Graphics.DrawArc expects, but they are negated before
        ''' drawing.
        ''' </summary>
        Private pStartAngle As Double
        Private pSweepAngle As Double

        Private pFilled As Boolean = False

        ''' <summary>
        ''' Center of the arc; it is Nothing after the parameterless constructor, so Center must be
        ''' set before GetBounds or MoveGripPoint run.
        ''' </summary>
        Private pCenter As TORTERIOPoint
        ''' <summary>
        ''' Start and end points stay Nothing unless set through their properties; if either is
        ''' Nothing, Draw falls back to the center-and-angles scheme.
        ''' </summary>
        Private pStartPoint As TORTERIOPoint
        Private pEndPoint As TORTERIOPoint


        Private pRectangle As RectangleF
#End Region
        Private pRotation As Double = 0
#Region "CTors"

        Public Sub New()
            MyBase.New("", "ARC")
        End Sub


        Public Sub New(ByVal Name As String, ByVal Center As TORTERIOPoint, ByVal StartAngle As Double, ByVal SweepAngle As Double,
                           ByVal Radius As Double)

            MyBase.New(Name, "ARC")
            pCenter = Center
            ' X and Y copy the center, and MoveGripPoint positions the radial grips from X and Y
            ' rather than from pCenter.
            X = Center.X
            Y = Center.Y
            pStartAngle = StartAngle
            pSweepAngle = SweepAngle
            pRadius = Radius

        End Sub


#End Region
#Region "Properties"

        <DisplayName("Radius"), Category("Geometrie")>
        Public Property Radius() As Double
            Get
                Radius = pRadius
            End Get
            Set(ByVal value As Double)
                ' SetAEInfo runs before the field changes, so it still sees the old radius.
                SetAEInfo()
                pRadius = value
            End Set
        End Property


        <DisplayName("Gefüllt"), Category("Bogeninfo")>
        <TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property Filled() As Boolean
            Get
                Return pFilled
            End Get
            Set(ByVal value As Boolean)
                pFilled = value
                ' An empty rectangle goes with the redraw request, so no region limits the
                ' repaint.
                Document.NotifySubscribers(New RectangleF(), New RequestRedrawEventArgs("Circle Prop Filled Set"))

                SetAEInfo()

            End Set
        End Property


        <DisplayName("Startwinkel"), Category("Geometrie")>
        Public Property StartAngle() As Single
            Get
                ' Stored as Double but exposed as Single, so reading and writing back through the
                ' property can drop precision.
                StartAngle = CSng(pStartAngle)
            End Get
            Set(ByVal value As Single)
                SetAEInfo()
                pStartAngle = value
            End Set
        End Property

        <DisplayName("Winkel länge"), Category("Geometrie")>
        Public Property SweepAngle() As Single
            Get
                SweepAngle = CSng(pSweepAngle)
            End Get
            Set(ByVal value As Single)
                SetAEInfo()
                pSweepAngle = value
            End Set
        End Property

        <DisplayName("MittelPunkt"), Category("Geometrie")>
        Public Property Center() As TORTERIOPoint
            Get
                Center = pCenter
            End Get
            Set(ByVal value As TORTERIOPoint)
                SetAEInfo()
                pCenter = value

            End Set
        End Property

        <DisplayName("StartPunkt"), Category("Geometrie")>
        Public Property StartPoint() As TORTERIOPoint
            Get
                StartPoint = pStartPoint
            End Get
            Set(ByVal value As TORTERIOPoint)
                SetAEInfo()
                pStartPoint = value

            End Set
        End Property

        <DisplayName("EndPunkt"), Category("Geometrie")>
        Public Property EndPoint() As TORTERIOPoint
            Get
                EndPoint = pEndPoint
            End Get
            Set(ByVal value As TORTERIOPoint)
                SetAEInfo()
                pEndPoint = value
            End Set
        End Property

        <Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                GraphObjectType = GraphObjectType.Arc

            End Get
        End Property

#End Region
#Region "Methoden"

        ''' <summary>
        ''' Any exception raised while drawing is caught and ignored, so a failing arc is skipped
        ''' for that paint and the others still draw.
        ''' </summary>
        Public Overrides Sub Draw(ByVal g As Graphics)

            Try
                ' Objects on layers that are not plotable are not drawn at all.
                If LayerPlotable = False Then Exit Sub


                Dim pt2d As PointF
                Dim tpt As PointF
                Dim cPtr, spt, ept As TORTERIOPoint
                Dim sa, sw As Single
                Dim rad As Double

                cPtr = Center
                spt = StartPoint
                ept = EndPoint


                sa = CSng(pStartAngle)
                sw = CSng(pSweepAngle)
                rad = pRot

                Dim uL As New TORTERIOPoint
                Dim lR As New TORTERIOPoint
                uL.X = cPtr.X - pRadius
                uL.Y = cPtr.Y + pRadius

                lR.X = cPtr.X + pRadius
                lR.Y = cPtr.Y - pRadius

                ' Angle scheme: the arc comes only from the center, the radius and the stored
                ' angles.
                If (spt Is Nothing OrElse ept Is Nothing) Then ' we use the original scheme with center and angles.
                    ' World Y points up, because the upper-left corner uses center.Y + radius.
                    ' GDI+ measures DrawArc angles clockwise in a Y-down space, so both angles are
                    ' negated.
                    sa = sa * -1
                    sw = sw * -1
                    Dim rx As Integer
                    rx = CInt(pDocument.TransformDist2d(pRadius))
                    If (Matrix IsNot Nothing) Then
                        If (Matrix.IsIdentity = False) Then
                            cPtr = Matrix.ConvertPoint(pCenter)
                            ' Only ScaleX scales the radius, and Abs keeps the rectangle width
                            ' positive under a mirroring matrix.
                            rx = CInt(rx * Matrix.ScaleX)
                            rx = System.Math.Abs(rx)
                            ' The matrix rotation is subtracted because the angles are already
                            ' negated into screen direction.
                            sa += -Matrix.RotateAngle
                        End If
                    End If

                    ' Fixed-screen objects use their stored screen point and ignore the document
                    ' transform.
                    If (pFixedScreen) Then
                        tpt = pScreenPoint.ToPointF
                    Else
                        tpt = pDocument.TransformPoint(cPtr, mtrx:=Nothing)
                    End If
                    Dim rct As RectangleF


                    ' Square bounding the full circle, with integer-rounded corners; for tpt
                    ' (100.4, 50.6) and rx 20 it is (80, 31, 40, 40).
                    rct = New RectangleF(CInt(tpt.X) - rx, CInt(tpt.Y) - rx, CInt(rx * 2), CInt(rx * 2))
                    ' Nothing is drawn when the scaled radius is zero, because the rectangle
                    ' size check fails.
                    If rct.Width > 0 AndAlso rct.Height > 0 Then g.DrawArc(Document.BrushManager.GetPenForElement(Me), rct, sa, sw)
                Else
                    Dim sa2 As Single
                    Dim rx As Integer

                    rx = CInt(pDocument.TransformDist2d(pRadius))

                    ' Angles are recomputed only under a non-identity matrix; otherwise the stored
                    ' angles are used and negated at DrawArc.
                    If Matrix IsNot Nothing AndAlso Matrix.IsIdentity = False Then
                        rad += Matrix.RotateAngle
                        cPtr = Matrix.ConvertPoint(pCenter)
                        spt = Matrix.ConvertPoint(spt)
                        ept = Matrix.ConvertPoint(ept)
                        ' The start angle is the direction from the transformed center to the
                        ' transformed start point, plus the document rotation, converted from
                        ' radians to degrees.
                        sa = CSng(Math.RadToDegree(Math.AngleFromXAxis(cPtr, spt) + Document.Rotation))
                        sa2 = sa + sw
                        ' Exactly one negative scale axis means a mirror, so both ends shift back
                        ' by one sweep.
                        If (Matrix.ScaleX < 0 AndAlso Matrix.ScaleY >= 0) OrElse
                       (Matrix.ScaleX >= 0 AndAlso Matrix.ScaleY < 0) Then ' MirrorX
                            sa -= sw
                            sa2 -= sw
                        End If
                        ' Rebuilds a positive sweep from the two end angles; for sa 90 and sa2 0,
                        ' sa2 becomes 360 and sw 270, while for sa 100 and sa2 40, sw is 60.
                        If sa > sa2 Then
                            If sa2 = 0 Then
                                sa2 = 360
                                sw = sa2 - sa
                            Else
                                sw = sa - sa2
                            End If

                        Else
                            sw = sa2 - sa

                        End If

                        ' The sign this may introduce is removed by Abs before the rectangle is
                        ' built.
                        rx = CInt(rx * Matrix.ScaleX)

                    End If

                    If (pFixedScreen) Then
                        tpt = pScreenPoint.ToPointF
                    Else
                        tpt = pDocument.TransformPoint(cPtr, mtrx:=Nothing)
                    End If

                    rx = System.Math.Abs(rx)
                    Dim rect As New RectangleF(CInt(tpt.X) - rx, CInt(tpt.Y) - rx, CInt(rx * 2), CInt(rx * 2))


                    ' Angles are negated here, as in the other branch, to match GDI+ clockwise
                    ' angles.
                    If rect.Width > 0 AndAlso rect.Height > 0 Then g.DrawArc(Document.BrushManager.GetPenForElement(Me), rect, -sa, -sw)


                End If

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Returns the world-space square of the full circle, ignoring the sweep; center (10, 5)
        ''' with radius 2 gives (8, 3, 4, 4).
        ''' </summary>
        Public Overrides Function GetBounds() As RectangleF

            Dim r As New RectangleF(CSng(pCenter.X - Radius), CSng(pCenter.Y - Radius), CSng(Radius * 2), CSng(Radius * 2))

            Return r
        End Function

        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean

            Dim pt As TORTERIOPoint
            Dim d As Double

            ' The incoming point is in screen coordinates and is converted to CAD coordinates
            ' before the distance test.
            pt = pDocument.TransformPointCAD(Point.ToPointF)
            d = Math.GetDist2d(Me, pt)

            ' The test covers the whole disc, not just the swept part, and a distance equal to the
            ' radius counts as inside.
            If d > pRadius Then
                Return False
            Else
                Return True
            End If


        End Function

        ''' <summary>
        ''' Always returns -1.
        ''' </summary>
        Public Overrides Function PointOnObject(ByVal Point As TORTERIOPoint) As Integer

            Return -1

        End Function

        Public Overrides Function AreaIntersects(ByVal area() As TORTERIOPoint) As Boolean

        End Function



        ''' <summary>
        ''' Removes the grips keyed 0 to 2 and the selection entry, then notifies selection
        ''' listeners.
        ''' </summary>
        Public Overrides Sub DeselectMe()



            Document.GripPoints.Remove(Name + "CIRC_" & 0)
            Document.GripPoints.Remove(Name + "CIRC_" & 1)
            Document.GripPoints.Remove(Name + "CIRC_" & 2)

            Document.SelectedObjects.Remove(Name)
            pSelected = False
            Document.NotifySelectionChangedSubscribers()

        End Sub

        Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
            ' A repeated call on an already selected arc does nothing, so grips are not added
            ' twice.
            If Document.SelectedObjects.ContainsKey(Name) = False Then


                ' Grips appear only when ShowGripPoints is set; a fixed-screen arc places its grip
                ' at the screen point and flags the grip the same way.
                If (ShowGripPoints) Then
                    If (pFixedScreen) Then
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(pScreenPoint.X, pScreenPoint.Y, 0), Document,
                                                                  -1, Me, pIsReadonly), Name + "CIRC_" & 0)
                        CType(Document.GripPoints(Name + "CIRC_" & 0), ISHGGripPoint).FixedScreen = pFixedScreen

                    Else
                        ' MoveGripPoint treats any grip whose PointNumer is not positive as the
                        ' center grip.
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(pCenter.X, pCenter.Y), Document, -1, Me, pIsReadonly),
                                                                  Name + "CIRC_" & 0)
                    End If
                End If
                Document.Add2SelectedObject(Me, False, MultiSelect)
                pSelected = True

                Document.NotifySelectionChangedSubscribers()
            End If
        End Sub

        Public Overrides Sub AddChild(ByVal Child As ISHGBase)
            ' Children are stored by name for both key and value, and the change is passed to
            ' SetAEInfo.
            pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()

        End Sub

        Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)
            pChilds.Remove(Child.Name)
            SetAEInfo()

        End Sub
        Public Overrides Sub UpdateChilds()
        End Sub


#Region "Serializable"

        ''' <summary>
        ''' Deserialization constructor; it restores state through SetObjectDataInternal.
        ''' </summary>
        Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

            SetObjectDataInternal(info, context)
        End Sub

        <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)>
        Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) _
            Implements ISerializable.GetObjectData
            GetObjectDataInternal(info, context)
        End Sub


        ''' <summary>
        ''' Wird zum Deserialize aufgerufen wenn das OBJekt fertig deserialized wurde 
        ''' </summary>
        ''' <param name="sender"></param>
        Public Overridable Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization
            ' After deserialization completes, LayerName is taken again from the restored layer
            ' object.
            If pLayer IsNot Nothing Then LayerName = pLayer.Name
        End Sub

#End Region

#End Region


#Region "MovePointer"

        ''' <summary>
        ''' Stores the pending move offset and requests a full redraw; MoveEnd clears it.
        ''' </summary>
        Public Overrides Sub MoveDelta(ByVal Point As TORTERIOPoint)
            pMoveDelta = Point
            Document.NotifySubscribers(New RectangleF(), Nothing)

        End Sub

        Public Overrides Sub MoveEnd()
            pMoveDelta = Nothing
        End Sub

        Public Overrides Sub RotateDelta(radDegree As Double)
        End Sub

        Public Overrides Sub RotateEnd(abort As Boolean)
        End Sub

        ''' <summary>
        ''' Grip 1 sets the radius and any non-positive grip number moves the center; afterwards the
        ''' radial grips 1 to 4 are rebuilt around X and Y.
        ''' </summary>
        Public Sub MoveGripPoint(ByVal GripPoint As ISHGGripPoint, ByVal Point As TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
            If (GripPoint.PointNumer > 0) Then
                Select Case GripPoint.PointNumer
                    Case 1
                        GripPoint.Y = Me.Y
                        ' The radius grip stays on the horizontal line through the center and is
                        ' pushed to center.X + 1 if it reaches or crosses to the left.
                        If (GripPoint.X <= pCenter.X) Then GripPoint.X = pCenter.X + 1
                        ' Only the horizontal distance counts; center X 10 and pointer X 14.5 give
                        ' radius 4.5.
                        Radius = Math.GetDist2d(New TORTERIOPoint(pCenter.X, 0), New TORTERIOPoint(Point.X, 0))

                End Select
            Else
                ' Moving the center updates X, Y and a new pCenter, and the radius is kept.
                X = Point.X
                Y = Point.Y
                pCenter = New TORTERIOPoint(X, Y) ' the arc is drawn around pCenter
            End If
            Try
                Dim gp As ISHGGripPoint

                ' Grips 1 to 4 sit east, north, west and south at radius distance; center (0, 0)
                ' with radius 5 gives (5, 0), (0, 5), (-5, 0), (0, -5). The Try stops the
                ' repositioning at the first failing lookup.
                gp = CType(Document.GripPoints(Name + "CIRC_" & 1), ISHGGripPoint)
                If (gp IsNot Nothing) Then

                    gp.X = X + Radius
                    gp.Y = Y

                End If

                gp = CType(Document.GripPoints(Name + "CIRC_" & 2), ISHGGripPoint)
                If (gp IsNot Nothing) Then
                    gp.X = X
                    gp.Y = Y + Radius

                End If

                gp = CType(Document.GripPoints(Name + "CIRC_" & 3), ISHGGripPoint)
                If (gp IsNot Nothing) Then
                    gp.X = X - Radius
                    gp.Y = Y


                End If

                gp = CType(Document.GripPoints(Name + "CIRC_" & 4), ISHGGripPoint)
                If (gp IsNot Nothing) Then
                    gp.X = X
                    gp.Y = Y - Radius

                End If
            Catch ex As Exception
            End Try
        End Sub

#End Region

        Public Overrides Function Copy() As Object
            Dim cp As ISHGArc
            ' Creates the copy through the document under a name from CopyName, so the angles pass
            ' through the Single properties. CopyBase is then applied to the new arc.
            cp = Document.AddArc(CopyName(Name, 0), Me.Center, Me.StartAngle, Me.SweepAngle, Me.Radius)

            CopyBase(cp)

            Return cp
        End Function

        Public Sub PopulateSnapPoint(ByVal Point As TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
            Dim Dist As Double
            Dim d As Double

            ' The snap tolerance is a tenth of the radius, so radius 20 gives 2. Only the center
            ' snap mode is offered, carrying the measured distance.
            Dist = Radius * 0.1

            d = Math.GetDist2d(Me, Point)
            If d < Dist Then 'erst mal 10 % der größe
                Document.SnapPoints.Add(New ISHGSnapPoint(Me, d, TORTERIODocuments.ISHGDocument.SnapModeEnum.Center, Document))
            End If
        End Sub

    End Class
End Namespace
