' Draws an ellipse from a center and two stored corner points, turned by its own rotation plus the
' rotation of any attached matrix, and handles its selection, copying and serialization in the
' document. Draw is the hub: it maps the corners to screen space and caches the resulting box in
' pRectangle. GetBounds, PointInObject and Copy all read that cache, so their answers follow the
' most recent Draw. SelectMe and DeselectMe share one grip key scheme, the name plus "ELLIP_" plus
' an index 0 to 4, and the two must stay in step. Each property setter calls SetAEInfo, and Filled
' also asks the document for a redraw.
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.Math
Imports System.Drawing
Imports System.Runtime.Serialization
Imports System.Security.Permissions
Namespace TORTERIOGraphObjects
    ''' <summary>
    ''' Serialization goes through ISerializable: GetObjectData hands off to GetObjectDataInternal,
    ''' and the special constructor hands off to SetObjectDataInternal.
    ''' </summary>
    <Serializable()>
    Public Class ISHGEllipse
        Inherits ISHGBase
        Implements ISerializable
        Implements IDeserializationCallback
        Implements IGripPointMove
        Implements ISnapPointPopulate

        Private pFilled As Boolean = False

        Private pCenter As TORTERIOPoint

        ''' <summary>
        ''' Width and height are stored and copied, but Draw sizes the ellipse from pTopLeft and
        ''' pBottomRight alone.
        ''' </summary>
        Private pWidth As Double
        Private pHeight As Double
        ''' <summary>
        ''' Degrees as taken by GDI+ RotateAt; Draw negates the value, so a positive rotation turns
        ''' the ellipse counterclockwise on screen.
        ''' </summary>
        Private pRotation As Double = 0.0

        ''' <summary>
        ''' Corners in document coordinates; Draw maps them to screen space, and SelectMe places
        ''' grips 1 and 4 on them.
        ''' </summary>
        Private pTopLeft As TORTERIOPoint
        Private pBottomRight As TORTERIOPoint

        ''' <summary>
        ''' Screen-space box cached by the last Draw. GetBounds and Copy read it, so it stays empty
        ''' until the shape has been drawn once.
        ''' </summary>
        Private pRectangle As RectangleF = New RectangleF()

        ''' <summary>
        ''' Creates an unnamed ellipse with the type label "Ellipse" and no geometry yet.
        ''' </summary>
        Public Sub New()
            MyBase.New("", "Ellipse")
        End Sub

        ''' <summary>
        ''' Width and height are not derived from the corners here; they stay 0 until set.
        ''' </summary>
        Public Sub New(Name As String, Center As TORTERIOPoint, TopLeft As TORTERIOPoint, BottomRight As TORTERIOPoint)
            MyBase.New(Name, "Ellipse")
            pCenter = Center
            pTopLeft = TopLeft
            pBottomRight = BottomRight
        End Sub

        <System.ComponentModel.Category("Geometrie")>
        <System.ComponentModel.DisplayName("Drehung der Ellipse")>
        Public Property EllipsRotation As Double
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
        <System.ComponentModel.DisplayName("Höhe")>
        Public Property Heigth As Double
            Get
                Return pHeight
            End Get
            Set(value As Double)
                Me.SetAEInfo()
                pHeight = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie")>
        <System.ComponentModel.DisplayName("Breite")>
        Public Property Width As Double
            Get
                Return pWidth
            End Get
            Set(value As Double)
                Me.SetAEInfo()
                pWidth = value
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
                ' SetAEInfo runs before the flag changes, then a redraw request goes out so the
                ' new fill shows at once.
                Me.SetAEInfo()
                pFilled = value
                Me.Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("Circle Prop Filled Set"))
            End Set
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return BeldeTo.GraphObjectType.Ellipse
            End Get
        End Property

        Public Overrides Sub Draw(g As System.Drawing.Graphics)
            ' Any exception raised while drawing is caught and dropped, so Draw does not throw to
            ' its caller.
            Try
                ' On a layer that is not plotable nothing is drawn and pRectangle keeps the box
                ' from the previous Draw.
                If Me.LayerPlotable Then
                    Dim p1, p2, p3, p4 As PointF
                    Dim pTopLeftct As TORTERIOPoint = Me.pTopLeft
                    Dim pBottomRightct As TORTERIOPoint = Me.pBottomRight
                    Dim pcenterct As TORTERIOPoint = Me.pCenter
                    Dim screenCenter As PointF
                    Dim radRotation As Double
                    radRotation = Me.EllipsRotation

                    ' A non-identity matrix adds its angle to the ellipse's own. Matrix3 is
                    ' rebuilt with rotation 0, so ConvertPoint applies only offset and scale, and
                    ' the rotation is applied later through the Graphics transform.
                    If Me.Matrix IsNot Nothing AndAlso Not Me.Matrix.IsIdentity Then
                        radRotation = radRotation + Me.Matrix.RotateAngle
                        Dim mtx As New Matrix3(Me.Matrix.OffsetX,
                                          Me.Matrix.OffsetY, Me.Matrix.ScaleX, Me.Matrix.ScaleY, 0.0)

                        pTopLeftct = mtx.ConvertPoint(Me.pTopLeft)
                        pBottomRightct = mtx.ConvertPoint(Me.pBottomRight)
                        pcenterct = mtx.ConvertPoint(Me.pCenter)
                    End If

                    ' The screen-space center is the pivot for the rotation below.
                    screenCenter = Me.Document.TransformPoint(pcenterct)

                    ' For a fixed-screen ellipse all corners sit on the stored screen point, so
                    ' the box has zero width and height.
                    If pFixedScreen Then
                        p1 = pScreenPoint.ToPointF
                        p2 = pScreenPoint.ToPointF
                        p3 = pScreenPoint.ToPointF
                        p4 = pScreenPoint.ToPointF
                    Else
                        p1 = pDocument.TransformPoint(pTopLeftct)
                        p4 = pDocument.TransformPoint(pBottomRightct)
                    End If

                    Dim callerTransform As System.Drawing.Drawing2D.Matrix
                    Dim rotatedTransform As System.Drawing.Drawing2D.Matrix
                    ' Two clones: callerTransform restores the caller's transform, and rotatedTransform carries this
                    ' ellipse's rotation.
                    callerTransform = g.Transform.Clone
                    rotatedTransform = g.Transform.Clone

                    ' GDI+ turns positive angles clockwise on screen, so the angle is negated.
                    ' EllipsRotation 30 with a matrix angle of 15 gives RotateAt(-45) about the
                    ' screen center.
                    rotatedTransform.RotateAt(-radRotation, New PointF(screenCenter.X, screenCenter.Y))

                    g.Transform = rotatedTransform
                    ' FromLTRB keeps the corners as given: screen top-left (10,20) and
                    ' bottom-right (110,70) give X 10, Y 20, width 100, height 50.
                    pRectangle = RectangleF.FromLTRB(p1.X, p1.Y, p4.X, p4.Y)

                    ' Filled ellipses use the element's brush and outlines use its pen, both taken
                    ' from the document's BrushManager.
                    If pFilled = True Then

                        g.FillEllipse(Me.Document.BrushManager.GetBrushForElement(Me), pRectangle)
                    Else
                        g.DrawEllipse(Me.Document.BrushManager.GetPenForElement(Me), pRectangle)
                    End If

                    ' Putting the caller's transform back keeps later objects from inheriting this
                    ' ellipse's rotation.
                    g.ResetTransform()
                    g.Transform = callerTransform

                End If
            Catch ex As Exception

            End Try
        End Sub

        Public Overrides Function GetBounds() As System.Drawing.RectangleF
            Return pRectangle
        End Function

        Public Overloads Overrides Function PointInObject(Point As TORTERIOPoint) As Boolean
            ' The incoming point is taken as screen coordinates and converted to document
            ' coordinates. Its distance from pCenter is then converted back to screen units to
            ' match pRectangle.
            Dim pt_act = pDocument.TransformPointCAD(Point.ToPointF)
            ' Screen distance from the centre, as pRectangle is in screen units.
            Dim iRadius = pDocument.TransformDist2d(TORTERIO.BeldeTo.Math.Math.GetDist2d(pCenter, pt_act))

            Dim MiRect = pRectangle
            ' The distance is compared with the full box width, and height and rotation play no
            ' part. For a box 100 px wide, a point 60 px from the center is a hit and one 120 px
            ' away is not.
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
        ''' Removes the same five grip keys that SelectMe can add, then drops the ellipse from the
        ''' selection and notifies listeners.
        ''' </summary>
        Public Overrides Sub DeselectMe()
            Me.Document.GripPoints.Remove(Name & "ELLIP_" & 0)
            Me.Document.GripPoints.Remove(Name & "ELLIP_" & 1)
            Me.Document.GripPoints.Remove(Name & "ELLIP_" & 2)
            Me.Document.GripPoints.Remove(Name & "ELLIP_" & 3)
            Me.Document.GripPoints.Remove(Name & "ELLIP_" & 4)

            Me.Document.SelectedObjects.Remove(Name)

            Me.pSelected = False
            Me.Document.NotifySelectionChangedSubscribers()
        End Sub

        Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
            ' An ellipse that is already selected is left alone, so its grips are not added a
            ' second time.
            If Me.Document.SelectedObjects.ContainsKey(Me.Name) Then
                Exit Sub
            End If
            If Me.ShowGripPoints Then
                ' A fixed-screen ellipse gets a single grip on its stored screen point, marked
                ' fixed-screen as well.
                If pFixedScreen Then
                    Me.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(Me.pScreenPoint.X, Me.pScreenPoint.Y, 0), Me.Document, -1, Me, pIsReadonly), Name & "ELLIP_" & 0)
                    CType(Me.Document.GripPoints(Name & "ELLIP_" & 0), ISHGGripPoint).FixedScreen = pFixedScreen
                Else
                    ' Grip 0 is the center. Grips 1 and 4 are the stored corners; grips 2 and 3
                    ' are the other two corners of the box they span.
                    Me.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(Me.pCenter.X, Me.pCenter.Y, 0), Me.Document, -1, Me, pIsReadonly), Name & "ELLIP_" & 0)
                    Me.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(Me.pTopLeft.X, Me.pTopLeft.Y), Me.Document, 1, Me, pIsReadonly), Name & "ELLIP_" & 1)
                    Me.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(Me.pBottomRight.X, Me.pTopLeft.Y), Me.Document, 2, Me, pIsReadonly), Name & "ELLIP_" & 2)
                    Me.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(Me.pTopLeft.X, Me.pBottomRight.Y), Me.Document, 3, Me, pIsReadonly), Name & "ELLIP_" & 3)
                    Me.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(Me.pBottomRight.X, Me.pBottomRight.Y), Me.Document, 4, Me, pIsReadonly), Name & "ELLIP_" & 4)
                End If
            End If
            ' The ellipse is registered in the selection only after its grips exist.
            Me.Document.Add2SelectedObject(Me, False, MultiSelect)

            Me.pSelected = True
            Me.Document.NotifySelectionChangedSubscribers()
        End Sub

        Public Overrides Sub AddChild(Child As ISHGBase)
            ' Child names serve as both key and value, and SetAEInfo runs after the change.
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
        ''' Once the whole graph is deserialized, LayerName is re-read from the layer object so the
        ''' two agree.
        ''' </summary>
        Public Overridable Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization
            If Me.pLayer IsNot Nothing Then
                Me.LayerName = Me.pLayer.Name
            End If
        End Sub

#End Region

#Region "IGripPointMove"

        Public Overloads Overrides Sub MoveDelta(Point As TORTERIOPoint)
            ' Only the offset of a move in progress is recorded; the geometry is unchanged and the
            ' document is asked to redraw with no event arguments.
            pMoveDelta = Point
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Sub

        Public Overloads Overrides Sub MoveEnd()
            ' Ending a move clears the offset without applying it to the center or corners.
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
            Dim copyCir As ISHGEllipse
            ' The document creates the copy under a name from CopyName, with the same center and
            ' corners. The setters below each run SetAEInfo on the copy, and setting Filled also
            ' requests a redraw.
            copyCir = Me.Document.AddEllipse(CopyName(Me.Name, 0), Me.Center, Me.pTopLeft, Me.pBottomRight)
            copyCir.Filled = Me.Filled
            copyCir.Width = Me.Width
            copyCir.Heigth = Me.Heigth
            ' The base Rotation and EllipsRotation are separate values, and both are carried over.
            copyCir.Rotation = Me.Rotation
            copyCir.EllipsRotation = Me.EllipsRotation
            ' The cached box is copied so the copy has bounds before it is first drawn.
            copyCir.pRectangle = Me.pRectangle
            ' Base-class state is copied last, after the ellipse's own fields.
            CopyBase(copyCir)
            Return copyCir
        End Function

        Public Sub PopulateSnapPoint(Point As TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint

        End Sub
    End Class
End Namespace
