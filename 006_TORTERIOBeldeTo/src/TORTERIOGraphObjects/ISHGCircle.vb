' Models a circle in document units and handles its drawing, hit-testing, selection grips,
' grip-driven editing, copying and center snapping. The center is kept twice, in pCenter and in
' the inherited X/Y, and the constructors, the Center setter and MoveGripPoint keep both in step.
' SelectMe registers up to five grip points in Document.GripPoints under the keys Name & "CIRC_0"
' to "CIRC_4", and DeselectMe removes the same keys. When a grip is dragged, ISHGGripPoint.Move
' calls MoveGripPoint with the grip's number: number 1 to 4 resizes the radius, any other number
' moves the center, and then the four edge grips are placed again.
Imports System.Drawing.Drawing2D
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects
    <Serializable()>
    Public Class ISHGCircle
        Inherits ISHGBase
        Implements Runtime.Serialization.ISerializable
        Implements Runtime.Serialization.IDeserializationCallback
        Implements IGripPointMove
        Implements ISnapPointPopulate

        ''' <summary>
        ''' The radius is in document (CAD) units. Draw converts it to pixels with TransformDist2d,
        ''' and PointInObject compares it with a distance that has been converted back into CAD
        ''' units.
        ''' </summary>
        Private pRadius As Double
        Private pFilled As Boolean = False
        ''' <summary>
        ''' Draw reads this field only when a non-identity Matrix applies; otherwise it uses the
        ''' inherited X/Y through Me. Only the three-argument constructor, the Center setter and
        ''' grip 0 in MoveGripPoint assign it.
        ''' </summary>
        Private pCenter As TORTERIOPoint

        Public Sub New()
            MyBase.New("", "CIRCLE")
        End Sub

        ''' <summary>
        ''' Sets the position only, so the radius stays 0 until Radius is assigned.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Point As TORTERIOPoint)
            MyBase.New(Name, "CIRCLE")
            X = Point.X
            Y = Point.Y
        End Sub

        Public Sub New(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Radius As Double)
            MyBase.New(Name, "CIRCLE")
            X = Point.X
            Y = Point.Y
            pCenter = Point
            pRadius = Radius
        End Sub

        <ComponentModel.Category("Geometrie"), ComponentModel.DisplayName("Radius")>
        Public Property Radius As Double
            Get
                Return pRadius
            End Get
            Set(value As Double)
                ' SetAEInfo runs before the new value is stored. It is the same change flag that
                ' ISHGGripPoint.Move raises through IObjectSyncInfo.
                SetAEInfo()
                pRadius = value
            End Set
        End Property

        <ComponentModel.Category("Geometrie"), ComponentModel.DisplayName("Mittelpunkt")>
        Public Property Center As TORTERIOPoint
            Get
                Return pCenter
            End Get
            Set(value As TORTERIOPoint)
                ' The setter copies the new center into X/Y, so GetBounds, PointInObject, the
                ' grips and snapping follow the new center.
                SetAEInfo()
                pCenter = value
                X = pCenter.X
                Y = pCenter.Y
            End Set
        End Property

        <ComponentModel.Category("Kreisinfo"), ComponentModel.DisplayName("Gefüllt"), ComponentModel.TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property Filled As Boolean
            Get
                Return pFilled
            End Get
            Set(value As Boolean)
                SetAEInfo()
                pFilled = value
                ' Changing Filled alters only the appearance, so the setter asks the document for
                ' a redraw, passing an empty RectangleF.
                Document.NotifySubscribers(New RectangleF, New RequestRedrawEventArgs("Circle Prop Filled Set"))
            End Set
        End Property
        <ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return GraphObjectType.Circle
            End Get
        End Property

        Public Overrides Sub Draw(g As Graphics)
            Try
                If LayerPlotable Then
                    ' Assigning to Integer rounds the screen radius to whole pixels before it is
                    ' doubled into the ellipse size.
                    Dim trad As Integer = pDocument.TransformDist2d(pRadius)
                    Dim tpoint As Drawing.PointF
                    Dim tCenter As TORTERIOPoint = Me
                    Dim tHeight As Double = trad * 2
                    Dim tWidth As Double = trad * 2
                    Dim tRot As Double = pRot
                    ' With a non-identity Matrix the circle can become an ellipse. Example: a 10
                    ' px radius with ScaleX 2 and ScaleY 1 gives a 40 by 20 box, and the matrix
                    ' angle is added to the object's own rotation.
                    If Matrix IsNot Nothing AndAlso Not Matrix.IsIdentity Then
                        tCenter = Matrix.ConvertPoint(pCenter)
                        tWidth *= Matrix.ScaleX
                        tHeight *= Matrix.ScaleY
                        tRot += Matrix.RotateAngle
                    End If
                    ' An object fixed to the screen keeps its own screen point, so the document's
                    ' CAD-to-screen transform is skipped.
                    If pFixedScreen Then
                        tpoint = pScreenPoint.ToPointF
                    Else
                        tpoint = pDocument.TransformPoint(tCenter)
                    End If

                    ' The original transform is copied before rotating about the on-screen center
                    ' and restored afterwards, so later objects are not drawn rotated. RotateAt
                    ' takes degrees.
                    Dim orgmatrix As Drawing2D.Matrix = g.Transform
                    Dim rotMatrix As Drawing2D.Matrix = g.Transform
                    rotMatrix.RotateAt(-tRot, New Drawing.PointF(tpoint.X, tpoint.Y))
                    g.Transform = rotMatrix
                    ' The Graphics.Transform setter stores a copy of the matrix, so rotMatrix can
                    ' be disposed as soon as it is assigned.
                    rotMatrix.Dispose()

                    ' The box is centred on the screen point. Example: tpoint (100, 50) with a 40
                    ' by 20 size gives the rectangle (80, 40, 40, 20).
                    Dim trect As New RectangleF((tpoint.X - tWidth / 2), (tpoint.Y - tHeight / 2), tWidth, tHeight)
                    If pFilled Then
                        g.FillEllipse(Document.BrushManager.GetBrushForElement(Me), trect)
                    Else
                        g.DrawEllipse(Document.BrushManager.GetPenForElement(Me), trect)
                    End If
                    g.ResetTransform()
                    g.Transform = orgmatrix
                    orgmatrix.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Sub

        Public Overrides Function GetBounds() As RectangleF
            ' The bounds are in CAD units and come from X/Y and the radius only. Example: X=10,
            ' Y=5, R=3 gives (7, 2, 6, 6). Neither Matrix nor Filled affects them.
            Dim rect As New RectangleF(X - Radius, Y - Radius, Radius * 2, Radius * 2)
            Return rect
        End Function

        Public Overrides Function PointInObject(Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            Dim tCircleCenter As TORTERIOPoint
            ' The incoming point is in screen coordinates and is converted to CAD units before it
            ' is measured against pRadius. The whole disk counts as a hit, including the rim
            ' (distance equal to the radius), whether Filled is set or not.
            Dim tPointInCAD As TORTERIOPoint = pDocument.TransformPointCAD(Point.ToPointF)
            Dim tDist As Double
            tCircleCenter = Me
            tDist = Math.GetDist2d(tCircleCenter, tPointInCAD)

            If tDist > pRadius Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Overrides Function PointOnObject(Point As TORTERIOGeometrics.TORTERIOPoint) As Integer
            ' Always returns -1, so no part of the circle is reported by index.
            Return -1
        End Function

        Public Overrides Function AreaIntersects(area() As TORTERIOPoint) As Boolean

        End Function

        Public Overrides Sub DeselectMe()
            ' Removes the same five keys that SelectMe adds. For a screen-fixed circle only the
            ' "CIRC_0" key was added.
            Document.GripPoints.Remove(Name & "CIRC_0")
            Document.GripPoints.Remove(Name & "CIRC_1")
            Document.GripPoints.Remove(Name & "CIRC_2")
            Document.GripPoints.Remove(Name & "CIRC_3")
            Document.GripPoints.Remove(Name & "CIRC_4")
            Document.SelectedObjects.Remove(Name)
            pSelected = False
            Document.NotifySelectionChangedSubscribers()
        End Sub

        Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)
            ' Selecting a circle that is already selected does nothing, so its grips are not
            ' registered twice.
            If Not Document.SelectedObjects.ContainsKey(Name) Then
                If ShowGripPoints Then
                    ' A screen-fixed circle gets only a center grip, placed at its screen point
                    ' and flagged FixedScreen, so the grip draws and hit-tests without the
                    ' document transform.
                    If pFixedScreen Then
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOGeometrics.TORTERIOPoint(pScreenPoint.X, pScreenPoint.Y, 0), Document, -1, Me, pIsReadonly), Name & "CIRC_" & 0)
                        CType(Document.GripPoints(Name & "CIRC_" & 0), ISHGGripPoint).FixedScreen = pFixedScreen
                    Else
                        ' Grip numbers: -1 is the center, 1 is right, 2 is +Y, 3 is left and 4 is
                        ' -Y. MoveGripPoint picks its case from these numbers, while the
                        ' dictionary keys use 0 to 4.
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(X, Y, 0), Document, -1, Me, pIsReadonly), Name & "CIRC_" & 0)
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(X + Radius, Y, 0), Document, 1, Me, pIsReadonly), Name & "CIRC_" & 1)
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(X, Y + Radius, 0), Document, 2, Me, pIsReadonly), Name & "CIRC_" & 2)
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(X - Radius, Y, 0), Document, 3, Me, pIsReadonly), Name & "CIRC_" & 3)
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(X, Y - Radius, 0), Document, 4, Me, pIsReadonly), Name & "CIRC_" & 4)
                    End If
                End If
                Document.Add2SelectedObject(Me, False, MultiSelect)
                pSelected = True
                Document.NotifySelectionChangedSubscribers()
            End If
        End Sub

        Public Overrides Sub AddChild(Child As ISHGBase)
            ' Children are stored by name, both as key and as value, and each change raises the
            ' change flag.
            pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub RemoveChild(Child As ISHGBase)
            pChilds.Remove(Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub UpdateChilds()

        End Sub

        Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
            SetObjectDataInternal(info, context)
        End Sub

        ''' <summary>
        ''' Shadows hides the base GetObjectData, and all field writing goes through
        ''' GetObjectDataInternal, just as the deserialization constructor uses
        ''' SetObjectDataInternal.
        ''' </summary>
        Public Overridable Shadows Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
            GetObjectDataInternal(info, context)
        End Sub

        Public Overridable Sub OnDeserialization(sender As Object) Implements Runtime.Serialization.IDeserializationCallback.OnDeserialization
            ' After the object graph is restored, LayerName is refreshed from the deserialized
            ' layer object.
            If pLayer IsNot Nothing Then
                LayerName = pLayer.Name
            End If
        End Sub

        Public Overrides Sub MoveDelta(Point As TORTERIOGeometrics.TORTERIOPoint)
            ' Stores the drag offset in the base field and requests a redraw; MoveEnd clears it
            ' again.
            pMoveDelta = Point
            Document.NotifySubscribers(New RectangleF, Nothing)
        End Sub

        Public Overrides Sub MoveEnd()
            pMoveDelta = Nothing
        End Sub

        Public Overrides Sub RotateDelta(radDegree As Double)
        End Sub

        Public Overrides Sub RotateEnd(abort As Boolean)
        End Sub

        Public Sub MoveGripPoint(GripPoint As ISHGGripPoint, ByVal Point As TORTERIOGeometrics.TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
            ' Grips numbered 1 to 4 change only the radius. The center grip (-1) or any number of
            ' 0 or less moves the center instead.
            If GripPoint.PointNumer > 0 Then
                'Radius berechnen
                Select Case GripPoint.PointNumer
                    Case 1 'Rechter Griffpunkt
                        ' The right grip is pinned to the center's horizontal line and kept at
                        ' least one unit to its right. The radius uses only the pointer's X:
                        ' center X 10 and pointer X 25 give radius 15, whatever the pointer's Y.
                        GripPoint.Y = Y
                        If GripPoint.X <= X Then GripPoint.X = X + 1
                        Radius = Math.GetDist2d(New TORTERIOPoint(X, 0), New TORTERIOPoint(Point.X, 0))
                    Case 2 'Oberer Griffpunkt
                        GripPoint.X = X
                        If GripPoint.Y <= Y Then GripPoint.Y = Y + 1
                        ' The Y values are placed in the X slots of the two points, so GetDist2d
                        ' measures the vertical offset. Example: center Y 20 and pointer Y 12 give
                        ' radius 8.
                        Radius = Math.GetDist2d(New TORTERIOPoint(Y, 0), New TORTERIOPoint(Point.Y, 0))
                    Case 3 'Linker Griff
                        GripPoint.Y = Y
                        If GripPoint.X >= X Then GripPoint.X = X - 1
                        Radius = Math.GetDist2d(New TORTERIOPoint(X, 0), New TORTERIOPoint(Point.X, 0))
                    Case 4 'Unterer Griffpunkt
                        GripPoint.X = X
                        If GripPoint.Y >= Y Then GripPoint.Y = Y - 1
                        Radius = Math.GetDist2d(New TORTERIOPoint(Y, 0), New TORTERIOPoint(Point.Y, 0))
                End Select
            Else
                ' Grip 0 moves the center; pCenter is rebuilt so that Draw's matrix path sees the
                ' new center too.
                X = Point.X
                Y = Point.Y
                pCenter = New TORTERIOPoint(X, Y, 0)
            End If

            'Mittelpunkt verschieben und Griffpunkte anpassen
            Try
                ' Runs after either branch and places the four edge grips from the current center
                ' and radius. This also overwrites the dragged grip's clamped position, so it ends
                ' exactly on the circle.
                Dim rt = CType(Document.GripPoints(Name & "CIRC_1"), ISHGGripPoint)
                If rt IsNot Nothing Then
                    rt.X = X + Radius
                    rt.Y = Y
                End If

                Dim top = CType(Document.GripPoints(Name & "CIRC_2"), ISHGGripPoint)
                If top IsNot Nothing Then
                    top.X = X
                    top.Y = Y + Radius
                End If

                Dim lt = CType(Document.GripPoints(Name & "CIRC_3"), ISHGGripPoint)
                If lt IsNot Nothing Then
                    lt.X = X - Radius
                    lt.Y = Y
                End If

                Dim bt = CType(Document.GripPoints(Name & "CIRC_4"), ISHGGripPoint)
                If bt IsNot Nothing Then
                    bt.X = X
                    bt.Y = Y - Radius
                End If
            Catch ex As Exception

            End Try

        End Sub

        Public Overrides Function Copy() As Object
            ' The copy is created through Document.AddCircle, so it is registered in the document
            ' under the name CopyName returns. Filled is copied explicitly, and CopyBase carries
            ' over the shared base state.
            Dim NewCircle As ISHGCircle = Document.AddCircle(CopyName(Name, 0), Center, Radius)
            NewCircle.Filled = Filled
            CopyBase(NewCircle)
            Return NewCircle
        End Function

        Public Sub PopulateSnapPoint(Point As TORTERIOGeometrics.TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
            Dim tMaxDist As Double
            Dim tActDist As Double
            ' Center snapping reaches out to 10% of the radius. Example: with radius 50, a point
            ' less than 5 units from the center adds a Center snap point that records that
            ' distance.
            tMaxDist = Radius * 0.1
            tActDist = Math.GetDist2d(Me, Point)
            If tActDist < tMaxDist Then
                Document.SnapPoints.Add(New ISHGSnapPoint(Me, tActDist, ISHGDocument.SnapModeEnum.Center, Document))
            End If
        End Sub
    End Class
End Namespace
