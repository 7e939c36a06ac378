' Draws an elliptical arc: the part of the ellipse inscribed in the box spanned by two stored
' corners, starting at StartAngle and running SweepAngle degrees, turned by its own rotation and
' by any attached matrix. With a matrix present, Draw recomputes start and sweep, including
' mirroring for negative scales. It also caches the screen box in pRectangle, which GetBounds,
' PointInObject and Copy read. SelectMe and DeselectMe share grip keys made of the name plus
' "ELLARC_" plus an index 0 to 4. Setters call SetAEInfo; Filled also requests a redraw, though
' Draw strokes the arc with a pen whatever Filled holds.
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.Math
Imports System.Drawing
Imports System.Runtime.Serialization
Imports System.Security.Permissions

Namespace TORTERIOGraphObjects
    ''' <summary>
    ''' Serialization is handed to GetObjectDataInternal and SetObjectDataInternal through
    ''' ISerializable.
    ''' </summary>
    <Serializable()>
    Public Class ISHGEllipticalArc
        Inherits ISHGBase
        Implements ISerializable
        Implements IDeserializationCallback
        Implements IGripPointMove
        Implements ISnapPointPopulate

        Private pFilled As Boolean = False

        Private pCenter As TORTERIOPoint

        ''' <summary>
        ''' Angles are in degrees and run counterclockwise on screen, because Draw negates them
        ''' before DrawArc. pEndAngle is read only when a matrix is present.
        ''' </summary>
        Private pStartAngle As Double
        Private pEndAngle As Double
        ''' <summary>
        ''' Main and minor angles enter drawing only through the quarter-turn test in Draw.
        ''' </summary>
        Private pMainAngle As Double
        Private pMinorAngle As Double
        ''' <summary>
        ''' Without a matrix, Draw uses this stored sweep directly.
        ''' </summary>
        Private pSweepAngle As Double
        ''' <summary>
        ''' Own rotation in degrees, turned about the arc's screen center.
        ''' </summary>
        Private pRotation As Double = 0.0

        Private pTopLeft As TORTERIOPoint
        Private pBottomRight As TORTERIOPoint

        ''' <summary>
        ''' Start and end points are stored and copied but play no part in drawing.
        ''' </summary>
        Private pStartPoint As TORTERIOPoint
        Private pEndPoint As TORTERIOPoint

        ''' <summary>
        ''' Screen-space box cached by the last Draw. GetBounds and Copy read it, so it stays empty
        ''' until the shape has been drawn once.
        ''' </summary>
        Private pRectangle As RectangleF = New RectangleF()

        ''' <summary>
        ''' Creates an unnamed arc with the type label "Ellipse" and no geometry yet.
        ''' </summary>
        Public Sub New()
            MyBase.New("", "Ellipse")
        End Sub

        ''' <summary>
        ''' End, main and minor angles stay 0 until set separately.
        ''' </summary>
        Public Sub New(Name As String, Center As TORTERIOPoint, TopLeft As TORTERIOPoint,
                       BottomRight As TORTERIOPoint, StartAngle As Double, SweepAngle As Double)
            MyBase.New(Name, "Ellipse")
            pCenter = Center
            pTopLeft = TopLeft
            pBottomRight = BottomRight
            pStartAngle = StartAngle
            pSweepAngle = SweepAngle
        End Sub

        <System.ComponentModel.Category("Geometrie")>
        <System.ComponentModel.DisplayName("Drehung der Ellipse")>
        Public Property EllipticalArcRotation As Double
            Get
                Return pRotation
            End Get
            Set(value As Double)
                pRotation = value
                Me.SetAEInfo()
            End Set
        End Property


        <System.ComponentModel.Category("Geometrie")>
        <System.ComponentModel.DisplayName("Mittelpunkt")>
        Public Property Center As TORTERIOPoint
            Get
                Return pCenter
            End Get
            Set(value As TORTERIOPoint)
                Me.SetAEInfo()
                pCenter = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie")>
        <System.ComponentModel.DisplayName("Startwinkel")>
        Public Property StartAngle As Double
            Get
                Return pStartAngle
            End Get
            Set(value As Double)
                Me.SetAEInfo()
                pStartAngle = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie")>
        <System.ComponentModel.DisplayName("Endwinkel")>
        Public Property EndAngle As Double
            Get
                Return pEndAngle
            End Get
            Set(value As Double)
                Me.SetAEInfo()
                pEndAngle = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie")>
        <System.ComponentModel.DisplayName("Winkel länge")>
        Public Property SweepAngle As Double
            Get
                Return pSweepAngle
            End Get
            Set(value As Double)
                Me.SetAEInfo()
                pSweepAngle = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie")>
        <System.ComponentModel.DisplayName("Hauptwinkel")>
        Public Property MainAngle As Double
            Get
                Return pMainAngle
            End Get
            Set(value As Double)
                Me.SetAEInfo()
                pMainAngle = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie")>
        <System.ComponentModel.DisplayName("Nebenwinkel")>
        Public Property MinorAngle As Double
            Get
                Return pMinorAngle
            End Get
            Set(value As Double)
                Me.SetAEInfo()
                pMinorAngle = value
            End Set
        End Property

        <System.ComponentModel.Category("Kreisinfo")>
        <System.ComponentModel.DisplayName("Gefüllt")>
        <System.ComponentModel.TypeConverter(GetType(TypeConverters.BooleanConverter))>
        Public Property Filled As Boolean
            Get
                Return pFilled
            End Get
            Set(value As Boolean)
                Me.SetAEInfo()
                pFilled = value
                Me.Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("Circle Prop Filled Set"))
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie")>
        <System.ComponentModel.DisplayName("StartPunkt")>
        Public Property StartPoint As TORTERIOPoint
            Get
                Return pStartPoint
            End Get
            Set(value As TORTERIOPoint)
                Me.SetAEInfo()
                pStartPoint = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie")>
        <System.ComponentModel.DisplayName("EndPunkt")>
        Public Property EndPoint As TORTERIOPoint
            Get
                Return pEndPoint
            End Get
            Set(value As TORTERIOPoint)
                Me.SetAEInfo()
                pEndPoint = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return BeldeTo.GraphObjectType.EllipticalArc
            End Get
        End Property

        Public Overloads Overrides Sub Draw(g As System.Drawing.Graphics)
            ' Exceptions outside the inner Try are caught and dropped, so Draw does not throw to
            ' its caller.
            Try
                ' On a layer that is not plotable nothing is drawn and pRectangle keeps its
                ' previous box.
                If Me.LayerPlotable Then
                    Dim p2, p3 As PointF
                    Dim pTopLeftct As TORTERIOPoint = Me.pTopLeft
                    Dim pBottomRightct As TORTERIOPoint = Me.pBottomRight
                    Dim pcenterct As TORTERIOPoint = Me.pCenter

                    Dim screenCenter As PointF

                    Dim radRotation As Double

                    ' Local copies shadow the fields, so the adjustments below never change the
                    ' stored angles.
                    Dim pStartAngle As Double = Me.pStartAngle

                    Dim pSweepAngle = Me.pSweepAngle


                    ' The difference is rounded to an Integer: minor 270.4 and main 0 give 270,
                    ' which the quarter-turn test below then matches.
                    Dim EndAngle As Integer = Me.pMinorAngle - Me.pMainAngle
                    ' The matrix angle is also rounded to whole degrees when stored here.
                    Dim pRotate_JRTP As Integer = 0.0

                    radRotation = Me.EllipticalArcRotation

                    Dim mtx As Matrix3 = Me.Matrix

                    ' The matrix's angle is saved for later, and Matrix3 is rebuilt with rotation
                    ' 0, so ConvertPoint applies only offset and scale to the corners and center.
                    If mtx IsNot Nothing AndAlso Not mtx.IsIdentity Then
                        pRotate_JRTP = mtx.RotateAngle
                        mtx = New Matrix3(mtx.OffsetX,
                                          mtx.OffsetY,
                                          mtx.ScaleX,
                                          mtx.ScaleY,
                                          0.0)

                        pTopLeftct = mtx.ConvertPoint(Me.pTopLeft)
                        pBottomRightct = mtx.ConvertPoint(Me.pBottomRight)
                        pcenterct = mtx.ConvertPoint(Me.pCenter)

                        ' Under a transform the sweep is taken from start and end and the stored
                        ' SweepAngle is ignored. It runs counterclockwise from start to end: start 30
                        ' with end 120 gives 90, start 120 with end 30 gives 270.
                        If pStartAngle > Me.pEndAngle Then
                            pSweepAngle = Me.pEndAngle - pStartAngle + 360.0
                        Else
                            pSweepAngle = Me.pEndAngle - pStartAngle

                        End If


                        ' When minor minus main is -90 or 270, the start moves a further 270
                        ' degrees: start 30 becomes 300.
                        If EndAngle = -90 OrElse EndAngle = 270 Then
                            pStartAngle = pStartAngle + 270.0
                        End If

                        ' A negative x scale mirrors across the vertical axis. The start becomes
                        ' 180 minus start (30 gives 150), and the sweep and rotation change sign
                        ' so the arc runs the other way.
                        If mtx.ScaleX < 0 Then
                            radRotation = radRotation * -1.0
                            pStartAngle = (90.0 - pStartAngle) + 90.0

                            pSweepAngle = pSweepAngle * -1.0
                        End If

                        ' A negative y scale mirrors across the horizontal axis, and the start
                        ' becomes 360 minus start (30 gives 330). When both scales are negative
                        ' the start goes 30, then 150, then 210, a half turn, and the sweep and
                        ' rotation signs return to their original values.
                        If mtx.ScaleY < 0 Then
                            radRotation = radRotation * -1.0
                            pStartAngle = (90.0 - pStartAngle) + 270.0

                            pSweepAngle = pSweepAngle * -1.0
                        End If
                    End If

                    ' The screen-space center is the pivot for the arc's own rotation.
                    screenCenter = Me.Document.TransformPoint(pcenterct)

                    If pFixedScreen Then
                        ' Same size on screen, moved so that the anchor lies on its stored screen
                        ' point.
                        Dim anchor As PointF = pDocument.TransformPoint(Me)
                        ' Stored screen point (200,100) with the anchor at (150,80) gives a shift
                        ' of (50,20), which is added to both corners and to the center.
                        Dim shift As New SizeF(pScreenPoint.X - anchor.X, pScreenPoint.Y - anchor.Y)
                        p2 = pDocument.TransformPoint(pTopLeftct) + shift
                        p3 = pDocument.TransformPoint(pBottomRightct) + shift
                        screenCenter = screenCenter + shift
                    Else
                        p2 = pDocument.TransformPoint(pTopLeftct)
                        p3 = pDocument.TransformPoint(pBottomRightct)
                    End If

                    ' The box can come out with negative width or height when the screen axis runs
                    ' opposite to the document axis; the inner Try normalizes it.
                    pRectangle = RectangleF.FromLTRB(p2.X, p2.Y, p3.X, p3.Y)

                    Dim callerTransform As System.Drawing.Drawing2D.Matrix
                    Dim rotatedTransform As System.Drawing.Drawing2D.Matrix
                    ' Two clones: callerTransform restores the caller's transform afterwards, and rotatedTransform
                    ' collects the rotations for this arc only.
                    callerTransform = g.Transform.Clone
                    rotatedTransform = g.Transform.Clone

                    ' The Finally restores the caller's transform even when drawing the arc
                    ' throws.
                    Try
                        ' FromLTRB(10,50,110,20) gives Y 50 and height -30; this step turns that
                        ' into height 30 and Y 20. Width is treated the same way.
                        If pRectangle.Height < 0 Then
                            pRectangle.Height = System.Math.Abs(pRectangle.Height)
                            pRectangle.Y -= pRectangle.Height
                        End If
                        If pRectangle.Width < 0 Then
                            pRectangle.Width = System.Math.Abs(pRectangle.Width)
                            pRectangle.X -= pRectangle.Width
                        End If

                        ' The matrix rotation is pivoted at the matrix offset mapped to screen,
                        ' and the arc's own rotation at its screen center; both are negated so
                        ' positive angles turn counterclockwise on screen.
                        If pRotate_JRTP <> 0 Then
                            rotatedTransform.RotateAt(-pRotate_JRTP, pDocument.TransformPoint(New TORTERIOPoint(mtx.OffsetX, mtx.OffsetY)))
                        End If

                        rotatedTransform.RotateAt(-radRotation, New PointF(screenCenter.X, screenCenter.Y))

                        g.Transform = rotatedTransform
                        ' GDI+ measures arc angles clockwise on screen, so start and sweep are
                        ' negated. Start 30 with sweep 90 becomes DrawArc(-30, -90), which runs
                        ' counterclockwise on screen from 30 to 120 degrees.
                        g.DrawArc(Me.Document.BrushManager.GetPenForElement(Me), pRectangle, -pStartAngle, -pSweepAngle)
                    Catch ex As Exception
                    Finally
                        g.ResetTransform()
                        g.Transform = callerTransform
                    End Try

                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Returns the screen box cached by the last Draw.
        ''' </summary>
        Public Overrides Function GetBounds() As System.Drawing.RectangleF
            Return pRectangle
        End Function

        Public Overloads Overrides Function PointInObject(Point As TORTERIOPoint) As Boolean
            ' The point is taken as screen coordinates, and its distance from pCenter in document
            ' units is converted back to screen units.
            Dim pt_act = pDocument.TransformPointCAD(Point.ToPointF)
            ' Screen distance from the centre, as pRectangle is in screen units.
            Dim iRadius = pDocument.TransformDist2d(TORTERIO.BeldeTo.Math.Math.GetDist2d(pCenter, pt_act))

            Dim MiRect = pRectangle
            ' Only the distance against the full box width decides a hit; start and sweep are not
            ' tested, so the whole ellipse area up to that distance counts.
            If iRadius > MiRect.Width Then
                Return False
            End If


            Return True
        End Function

        Public Overloads Overrides Function PointOnObject(Point As TORTERIOPoint) As Integer
            ' Reports -1 for every point.
            Return -1
        End Function

        Public Overloads Overrides Function AreaIntersects(area() As TORTERIOPoint) As Boolean

        End Function

        ''' <summary>
        ''' Removes the five grip keys that SelectMe can add, then drops the arc from the selection
        ''' and notifies listeners.
        ''' </summary>
        Public Overrides Sub DeselectMe()
            Me.Document.GripPoints.Remove(Name & "ELLARC_" & 0)
            Me.Document.GripPoints.Remove(Name & "ELLARC_" & 1)
            Me.Document.GripPoints.Remove(Name & "ELLARC_" & 2)
            Me.Document.GripPoints.Remove(Name & "ELLARC_" & 3)
            Me.Document.GripPoints.Remove(Name & "ELLARC_" & 4)

            Me.Document.SelectedObjects.Remove(Name)

            Me.pSelected = False
            Me.Document.NotifySelectionChangedSubscribers()
        End Sub

        Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
            ' An arc that is already selected is left alone, so its grips are not added twice.
            If Me.Document.SelectedObjects.ContainsKey(Me.Name) Then
                Exit Sub
            End If
            If Me.ShowGripPoints Then
                ' A fixed-screen arc gets a single grip on its stored screen point, marked
                ' fixed-screen too.
                If pFixedScreen Then
                    Me.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(Me.pScreenPoint.X, Me.pScreenPoint.Y, 0), Me.Document, -1, Me, pIsReadonly), Name & "ELLARC_" & 0)
                    CType(Me.Document.GripPoints(Name & "ELLARC_" & 0), ISHGGripPoint).FixedScreen = pFixedScreen
                Else
                    ' Grip 0 is the center. Grips 1 and 4 are the stored corners; grips 2 and 3
                    ' are the other two corners of the box they span.
                    Me.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(Me.pCenter.X, Me.pCenter.Y, 0), Me.Document, -1, Me, pIsReadonly), Name & "ELLARC_" & 0)
                    Me.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(Me.pTopLeft.X, Me.pTopLeft.Y), Me.Document, 1, Me, pIsReadonly), Name & "ELLARC_" & 1)
                    Me.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(Me.pBottomRight.X, Me.pTopLeft.Y), Me.Document, 2, Me, pIsReadonly), Name & "ELLARC_" & 2)
                    Me.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(Me.pTopLeft.X, Me.pBottomRight.Y), Me.Document, 3, Me, pIsReadonly), Name & "ELLARC_" & 3)
                    Me.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(Me.pBottomRight.X, Me.pBottomRight.Y), Me.Document, 4, Me, pIsReadonly), Name & "ELLARC_" & 4)
                End If
            End If
            ' Registration in the selection comes after the grips are in place.
            Me.Document.Add2SelectedObject(Me, False, MultiSelect)

            Me.pSelected = True
            Me.Document.NotifySelectionChangedSubscribers()
        End Sub

        Public Overrides Sub AddChild(Child As ISHGBase)
            ' Child names are both key and value; SetAEInfo runs after each change.
            Me.pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub RemoveChild(Child As ISHGBase)
            Me.pChilds.Remove(Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub UpdateChilds()
        End Sub

#Region "Serialization"

        ''' <summary>
        ''' Deserialization constructor; all state is restored by SetObjectDataInternal.
        ''' </summary>
        Public Sub New(ByVal info As SerializationInfo,
                       ByVal context As StreamingContext)
            Me.SetObjectDataInternal(info, context)
        End Sub

        <SecurityPermission(SecurityAction.LinkDemand,
                              Flags:=SecurityPermissionFlag.SerializationFormatter)>
        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            Me.GetObjectDataInternal(info, context)
        End Sub

        ''' <summary>
        ''' After deserialization, LayerName is re-read from the layer object so the two agree.
        ''' </summary>
        Public Overridable Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization
            If Me.pLayer IsNot Nothing Then
                Me.LayerName = Me.pLayer.Name
            End If
        End Sub

#End Region

#Region "IGripPointMove"

        Public Overloads Overrides Sub MoveDelta(Point As TORTERIOPoint)
            ' Records the offset of a move in progress without changing the geometry, then
            ' requests a redraw with no event arguments.
            pMoveDelta = Point
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Sub

        Public Overloads Overrides Sub MoveEnd()
            ' Ending a move clears the offset without applying it.
            pMoveDelta = Nothing
        End Sub

        Public Overloads Overrides Sub RotateDelta(radDegree As Double)
        End Sub

        Public Overloads Overrides Sub RotateEnd(abort As Boolean)
        End Sub

#End Region

        Public Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
        End Sub

        Public Overrides Function Copy() As Object
            Dim copyCir As ISHGEllipticalArc
            ' The document creates the copy with the same center, corners, start and sweep. The
            ' setters below each run SetAEInfo, and setting Filled also requests a redraw.
            copyCir = Me.Document.AddEllipticalArc(CopyName(Me.Name, 0), Me.Center, Me.pTopLeft, Me.pBottomRight, Me.StartAngle, Me.SweepAngle)
            copyCir.Filled = Me.Filled
            copyCir.EllipticalArcRotation = Me.EllipticalArcRotation
            ' End, main and minor angles are carried over because Draw reads them whenever a
            ' matrix is present.
            copyCir.EndAngle = Me.EndAngle
            copyCir.MainAngle = Me.MainAngle
            copyCir.MinorAngle = Me.MinorAngle
            copyCir.StartPoint = Me.StartPoint
            copyCir.EndPoint = Me.EndPoint
            ' The cached box is copied so the copy has bounds before it is first drawn.
            copyCir.pRectangle = Me.pRectangle
            ' Base-class state is copied last.
            CopyBase(copyCir)
            Return copyCir
        End Function

        Public Sub PopulateSnapPoint(Point As TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
            Dim dist = TORTERIO.BeldeTo.Math.Math.GetDist2d(Me, Point)
        End Sub
    End Class
End Namespace
