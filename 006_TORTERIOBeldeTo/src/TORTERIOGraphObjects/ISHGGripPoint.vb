' A square, round or triangular handle that the user drags to edit a drawing object, kept at its
' own X/Y with a link to the point it stands for, an owner object and a handle number. Draw paints
' it in screen space, using the highlight colour while it is selected or the mouse is over it.
' IsMouseNear hit-tests the pointer in pixels and redraws only when the hover state changes. Move
' applies a drag: it either hands the point to MoveHandler, or snaps it, writes it to the attached
' point and itself, and forwards it to the owner (for example ISHGCircle.MoveGripPoint) before
' requesting a redraw. Serialization copies fields by reflection, keyed by field name.
Imports System.Drawing.Drawing2D
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects

Namespace TORTERIOGraphObjects
    Public Class ISHGGripPoint
        Inherits TORTERIOGeometrics.TORTERIOPoint
        Implements Runtime.Serialization.ISerializable
        Implements Runtime.Serialization.IDeserializationCallback

#Region "Private Member"
        ''' <summary>
        ''' The size is in screen pixels and is used both for drawing and for the hit box, so a
        ''' handle stays 10 by 10 pixels at any zoom.
        ''' </summary>
        Private pSize As New Size(10, 10)
        Private pColor As Color
        Private pSelectedColor As Color = Color.Red
        Private pDocument As ISHGDocument
        Private pLineWidth As Integer = 2
        ''' <summary>
        ''' Holds the point object passed to the constructor, so Move writes straight into that
        ''' object. ISHGCircle builds a new point for each grip, so its grips write to no shared
        ''' object.
        ''' </summary>
        Private pAttachedPoint As TORTERIOGeometrics.TORTERIOPoint
        ''' <summary>
        ''' Caches the hover state so that IsMouseNear redraws only on transitions.
        ''' </summary>
        Private pIsMouseNear As Boolean = False
        Private pSelected As Boolean = False
        ''' <summary>
        ''' Typed as Object. Move casts it to IObjectSyncInfo and IGripPointMove, and otherwise sets
        ''' its X/Y by late binding, which needs Option Strict Off.
        ''' </summary>
        Private pBaseObject As Object
        ''' <summary>
        ''' -1 means an unnumbered handle; ISHGCircle also uses -1 for its center grip.
        ''' </summary>
        Private pPointNumber As Integer = -1
        Private pFixedScreen As Boolean = False
        Private pMoveBasePoint As TORTERIOGeometrics.TORTERIOPoint
        Private pReadonly As Boolean = False
        Private pShapeStyle As GripPointShapeStyle = GripPointShapeStyle.Rectangle
        ''' <summary>
        ''' When set, Move passes the point to this handler and skips snapping, the attached-point
        ''' update, the owner callbacks and the redraw request. The read-only check still applies
        ''' first.
        ''' </summary>
        Private pMoveHandler As Action(Of TORTERIOGeometrics.TORTERIOPoint)
#End Region

        Public Enum GripPointShapeStyle
            Rectangle
            Round
            Triangle
        End Enum

#Region "Properties"
        Public Property Color() As Color
            Get
                Return pColor
            End Get
            Set(ByVal value As Color)
                pColor = value
            End Set
        End Property
        Public Property SelectedColor() As Color
            Get
                Return pSelectedColor
            End Get
            Set(ByVal value As Color)
                pSelectedColor = value
            End Set
        End Property
        Public ReadOnly Property Document() As ISHGDocument
            Get
                Return pDocument
            End Get
        End Property
        Public Property LineWidth() As Integer
            Get
                Return pLineWidth
            End Get
            Set(ByVal value As Integer)
                pLineWidth = value
            End Set
        End Property
        Public Property AttachedPoint() As TORTERIOGeometrics.TORTERIOPoint
            Get
                Return pAttachedPoint
            End Get
            Set(ByVal value As TORTERIOGeometrics.TORTERIOPoint)
                pAttachedPoint = value
            End Set
        End Property
        ''' <summary>
        ''' When True, X/Y are already screen coordinates and Draw and IsMouseNear use them without
        ''' transforming.
        ''' </summary>
        Public Property FixedScreen() As Boolean
            Get
                Return pFixedScreen
            End Get
            Set(ByVal value As Boolean)
                pFixedScreen = value
            End Set
        End Property
        Public Property MoveBasePoint() As TORTERIOGeometrics.TORTERIOPoint
            Get
                Return pMoveBasePoint
            End Get
            Set(ByVal value As TORTERIOGeometrics.TORTERIOPoint)
                pMoveBasePoint = value
            End Set
        End Property
        Public ReadOnly Property BaseObject() As Object
            Get
                Return pBaseObject
            End Get
        End Property
        Public ReadOnly Property PointNumer() As Integer
            Get
                Return pPointNumber
            End Get
        End Property
        Public Property ShapeStyle() As GripPointShapeStyle
            Get
                Return pShapeStyle
            End Get
            Set(ByVal value As GripPointShapeStyle)
                pShapeStyle = value
            End Set
        End Property
        Public Property MoveHandler As Action(Of TORTERIOGeometrics.TORTERIOPoint)
            Get
                Return pMoveHandler
            End Get
            Set(ByVal value As Action(Of TORTERIOGeometrics.TORTERIOPoint))
                pMoveHandler = value
            End Set
        End Property
#End Region
#Region "Public Methods"
        Public Sub New()
            MyBase.New
            pColor = Drawing.Color.Blue
        End Sub
        ''' <summary>
        ''' pPointNumber stays -1 and pBaseObject stays Nothing, so Move updates only the attached
        ''' point and itself.
        ''' </summary>
        Public Sub New(ByRef Point As TORTERIOGeometrics.TORTERIOPoint, ByRef GDoc As ISHGDocument, IsReadonly As Boolean)
            X = Point.X
            Y = Point.Y
            pAttachedPoint = Point
            pDocument = GDoc
            pColor = Color.Blue
            pReadonly = IsReadonly
        End Sub

        Public Sub New(ByRef Point As TORTERIOGeometrics.TORTERIOPoint, ByRef GDoc As ISHGDocument, ByVal PointNumber As Integer, ByVal GObj As Object, ByVal IsReadonly As Boolean)
            X = Point.X
            Y = Point.Y
            pAttachedPoint = Point
            pDocument = GDoc
            pBaseObject = GObj
            pPointNumber = PointNumber
            pColor = Color.Blue
            pReadonly = IsReadonly
        End Sub

        Public Sub Draw(ByRef g As Graphics)
            If pDocument IsNot Nothing Then
                Dim TPoint As Drawing.PointF
                If pFixedScreen Then
                    TPoint = ToPointF()
                Else
                    TPoint = pDocument.TransformPoint(Me)
                End If
                Dim tColor As Color
                If pSelected OrElse pIsMouseNear Then
                    tColor = pSelectedColor
                Else
                    tColor = pColor
                End If
                ' The box is centred on the screen point. Example: screen point (100, 50) gives
                ' the rectangle (95, 45, 10, 10).
                Dim tRect As New Rectangle(TPoint.X - pSize.Width / 2, TPoint.Y - pSize.Height / 2, pSize.Width, pSize.Height)
                'Rotation des Grippoint
                Dim tOrgMatrix As Drawing2D.Matrix = Nothing
                If Document.Rotation <> 0 Then
                    tOrgMatrix = g.Transform.Clone()
                    g.Transform.RotateAt(Math.RadToDegree(Document.Rotation), Document.TransformPoint(Document.RotationNullPoint))
                End If
                If pShapeStyle = GripPointShapeStyle.Rectangle Then
                    g.DrawRectangle(New Pen(tColor, pLineWidth), tRect)
                ElseIf pShapeStyle = GripPointShapeStyle.Round Then
                    g.DrawEllipse(New Pen(tColor, pLineWidth), tRect)
                ElseIf pShapeStyle = GripPointShapeStyle.Triangle Then
                    ' The triangle's base lies on the bottom edge of the box and its apex is above
                    ' the centre. The first point is repeated at the end because DrawLines draws
                    ' an open polyline.
                    Dim tWith As Double = pSize.Width / 2
                    Dim tHeight As Double = pSize.Height / 2
                    g.DrawLines(New Pen(tColor, pLineWidth), New PointF() {New PointF(TPoint.X - tWith, TPoint.Y + tHeight), New PointF(TPoint.X + tWith, TPoint.Y + tHeight), New PointF(TPoint.X, TPoint.Y - tWith), New PointF(TPoint.X - tWith, TPoint.Y + tHeight)})
                End If
                'Rotation zurücksetzen
                If Document.Rotation <> 0 Then g.Transform = tOrgMatrix
            End If
        End Sub
        Public Function IsMouseNear(ByVal Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            ' Both the pointer and the grip are taken to screen space, so the tolerance is
            ' measured in pixels.
            Dim PointOnScreen As Drawing.PointF = Document.TransformPoint(Point)
            ' A screen-fixed grip's X and Y are already in screen coordinates, as in Draw.
            Dim GrippointOnScreen As Drawing.PointF = If(pFixedScreen, ToPointF(), Document.TransformPoint(Me))
            Dim tGraph As Graphics = Document.Graph
            'Drehung beachten
            If pDocument.Rotation <> 0 AndAlso pDocument.ClipRect IsNot Nothing Then
                Dim pnts(1) As Drawing.PointF
                pnts(0) = New PointF(Document.ClipRect(0).X, Document.ClipRect(0).Y)
                pnts(1) = New PointF(Document.ClipRect(1).X, Document.ClipRect(1).Y)
                Dim tClip As RectangleF = New RectangleF(pnts(0).X, pnts(1).Y, (pnts(1).X - pnts(0).X), (pnts(0).Y - pnts(1).Y))
                Document.Graph.SetClip(tClip)
                Dim tCenteOnScreen As New PointF(Document.ClipRect(0).X + (Document.ClipRect(1).X - Document.ClipRect(0).X) / 2, Document.ClipRect(1).Y + (Document.ClipRect(0).Y - Document.ClipRect(1).Y) / 2)
                Dim myMatrix As Drawing2D.Matrix = New Drawing2D.Matrix()
                myMatrix.RotateAt(-(pDocument.Rotation / (System.Math.PI * 2)) * 360, tCenteOnScreen)
                tGraph.Transform = myMatrix
            End If

            IsMouseNear = False
            ' The comparisons are strict, so the box edges do not count. Example: for a grip at
            ' (100, 50), the pointer must satisfy 95 < x < 105 and 45 < y < 55.
            If PointOnScreen.X > GrippointOnScreen.X - pSize.Width / 2 AndAlso PointOnScreen.X < GrippointOnScreen.X + pSize.Width / 2 Then
                If PointOnScreen.Y > GrippointOnScreen.Y - pSize.Height / 2 AndAlso PointOnScreen.Y < GrippointOnScreen.Y + pSize.Height / 2 Then
                    IsMouseNear = True
                    ' Redraws only on the change from not-near to near, so staying inside the box
                    ' does not repaint on every mouse move.
                    If pIsMouseNear = False Then
                        pIsMouseNear = True
                        Draw(tGraph)
                    End If
                End If
            End If
            ' Leaving the box repaints the handle once in its normal colour.
            If pIsMouseNear <> IsMouseNear AndAlso IsMouseNear = False Then
                pIsMouseNear = False
                Draw(tGraph)
            End If
            ' Leaves the document's Graphics with the identity transform, whatever transform it
            ' held before this call.
            tGraph.ResetTransform()
        End Function

        Public Sub Move(ByRef Point As TORTERIOGeometrics.TORTERIOPoint)
            If Point Is Nothing OrElse Document Is Nothing Then Exit Sub
            'Gesperrt?
            If pReadonly Then Exit Sub
            If pMoveHandler IsNot Nothing Then
                pMoveHandler.Invoke(Point)
            Else
                Dim tPoint As TORTERIOGeometrics.TORTERIOPoint = Point
                ' A snap point, when present, replaces the pointer position. GetNearestSnapPoint
                ' takes no argument, so it works from the snap points collected earlier, for
                ' example through PopulateSnapPoint.
                Dim tSnapPoint As ISHGSnapPoint = Document.GetNearestSnapPoint()
                If tSnapPoint IsNot Nothing Then tPoint = tSnapPoint
                ' The attached point and the grip's own X/Y are set before the owner is called, so
                ' MoveGripPoint sees the grip already at the snapped position.
                pAttachedPoint.X = tPoint.X
                pAttachedPoint.Y = tPoint.Y
                X = tPoint.X
                Y = tPoint.Y
                'Bei gekoppelten Objekten die Update-Kennung setzen
                If pBaseObject IsNot Nothing Then
                    CType(pBaseObject, IObjectSyncInfo).SetAEInfo()
                End If
                'Attached Point aktualisieren
                If Tag IsNot Nothing AndAlso Tag.GetType Is GetType(TORTERIOView) Then
                ElseIf Not pPointNumber = -1 Then
                    If TypeOf pBaseObject Is IGripPointMove Then
                        CType(pBaseObject, IGripPointMove).MoveGripPoint(Me, tPoint)
                    End If
                Else
                    ' For an unnumbered grip whose owner does not implement IGripPointMove, the
                    ' owner itself is moved to the point by setting its X/Y directly.
                    If TypeOf pBaseObject Is IGripPointMove Then
                        CType(pBaseObject, IGripPointMove).MoveGripPoint(Me, tPoint)
                    ElseIf pBaseObject IsNot Nothing Then
                        pBaseObject.X = tPoint.X
                        pBaseObject.Y = tPoint.Y
                    End If
                End If
                If Document IsNot Nothing Then
                    Document.NotifySubscribers(New RectangleF, New RequestRedrawEventArgs("Grippoint Move"))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Restores every instance field of the runtime type that is not marked NonSerialized,
        ''' looked up by field name. Private fields declared in base classes are not returned by
        ''' GetFields, so they are not restored here. If a field is missing from the stream,
        ''' GetValue throws; the error is traced, the field keeps its default, and the remaining
        ''' fields are still read.
        ''' </summary>
        Public Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New
            'Alle Properties serialisieren die Serializable sind (Ausser gedifferte NotSerialized)
            Dim FieldsList As Reflection.FieldInfo()
            Dim tType As System.Type = Me.GetType
            'Alle Members ermitteln die für die Serialisierung in Frage kommen
            FieldsList = tType.GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            For i As Integer = 0 To FieldsList.Length - 1
                If Not FieldsList(i).IsNotSerialized Then
                    Try
                        Dim tValue As Object = info.GetValue(FieldsList(i).Name, FieldsList(i).FieldType)
                        FieldsList(i).SetValue(Me, tValue)
                    Catch ex As Exception
                        System.Diagnostics.Trace.WriteLine(System.Reflection.MethodBase.GetCurrentMethod.Name & " " & ex.ToString)
                    End Try
                End If
            Next
        End Sub

        ''' <summary>
        ''' Writes the same set of fields under the same names that the constructor above reads, so
        ''' both must use the same BindingFlags for data to round-trip.
        ''' </summary>
        Public Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData

            'Alle Property serialisieren die Serializable sind (Ausser gedifferte Notserialized)
            Dim FieldsList As Reflection.FieldInfo()
            Dim tType As System.Type = Me.GetType
            'Alle Members ermitteln die für die Serialisierung in Frage kommen      (Instance or Nonpublic)
            FieldsList = tType.GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            For i = 0 To FieldsList.Length - 1
                If Not FieldsList(i).IsNotSerialized Then
                    ' Values are added by reference, so referenced objects such as the document,
                    ' the owner and the MoveHandler delegate go into the stream along with the
                    ' grip.
                    Dim tObj As Object = FieldsList(i).GetValue(Me)
                    info.AddValue(FieldsList(i).Name, tObj)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Does nothing after deserialization; the constructor has already set every field.
        ''' </summary>
        Public Sub OnDeserialization(sender As Object) Implements Runtime.Serialization.IDeserializationCallback.OnDeserialization
        End Sub
#End Region
    End Class
End Namespace
