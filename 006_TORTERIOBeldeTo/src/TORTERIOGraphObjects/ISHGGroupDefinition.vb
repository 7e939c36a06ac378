' Holds three drawing-model types: a group definition, a hatch and a snap-point marker. The group
' definition keeps its members keyed by name and builds three filtered views from them on first
' read: attributes by tag, single texts, and remaining geometry. The hatch draws its own list of
' parts in its color, matrix and document context. Both register a grip with the document when
' selected and move their X/Y insertion point when grip 0 is dragged. When near a point, both can
' add an ISHGSnapPoint to Document.SnapPoints, which draws an orange square and hit-tests the
' mouse in screen pixels.
Option Explicit On 

Imports System.Drawing

Namespace TORTERIOGraphObjects

  <Serializable()>
  Public Class ISHGGroupDefinition
    Inherits ISHGBase
    Implements System.Runtime.Serialization.ISerializable
    Implements System.Runtime.Serialization.IDeserializationCallback
    Implements IGripPointMove
    Implements ISnapPointPopulate

    Private pFilled As Boolean = False
    ' Alle Elemente der Gruppe
    Private pGraphObjects As New TORTERIOCollections.TORTERIOHashArrayList
    ' Einheit des Blocks
    Private pUnit As String

    ''' <summary>
    ''' Einheit des Blocks
    ''' </summary>
    Public Property BlockUnit() As String
      Get
        Return pUnit
      End Get
      Set(ByVal value As String)
        pUnit = value
      End Set
    End Property

    Private pExtents() As TORTERIOGeometrics.TORTERIOPoint

    Public Property Extents() As TORTERIOGeometrics.TORTERIOPoint()
      Get
        Return pExtents
      End Get
      Set(ByVal value As TORTERIOGeometrics.TORTERIOPoint())
        pExtents = value
      End Set
    End Property
    ''' <summary>
    ''' The three caches start as Nothing and each is filled from GraphObjects on the first read of
    ''' its property; AddChild and RemoveChild in this class do not reset them.
    ''' </summary>
    <NonSerialized()>
    Private pAttributeDefinitions As Dictionary(Of String, ISHGAttribute)
    <NonSerialized()>
    Private pTextElementDefinitions As List(Of ISHGSingleText)
    <NonSerialized()>
    Private pGeometryDefinitions As List(Of ISHGBase)

    ''' <summary>
    ''' Keys are the attributes' AcadTag values, so two attributes with the same tag make
    ''' Dictionary.Add throw ArgumentException while the cache is being built.
    ''' </summary>
    Public ReadOnly Property AttributeDefinitions As Dictionary(Of String, ISHGAttribute)
      Get
        If pAttributeDefinitions Is Nothing Then
          pAttributeDefinitions = New Dictionary(Of String, ISHGAttribute)
          For Each Element As ISHGBase In GraphObjects
            If TypeOf Element Is ISHGAttribute Then
              Dim GSAttr As ISHGAttribute = Element
              pAttributeDefinitions.Add(GSAttr.AcadTag, GSAttr)
            End If
          Next
        End If
        Return pAttributeDefinitions
      End Get
    End Property

    ''' <summary>
    ''' Only texts whose TextType is SingleText are kept; an ISHGSingleText of another TextType
    ''' lands in neither this list nor GeometryDefinitions, because that one excludes every
    ''' ISHGSingleText.
    ''' </summary>
    Public ReadOnly Property TextElementDefinitions As List(Of ISHGSingleText)
      Get
        If pTextElementDefinitions Is Nothing Then
          pTextElementDefinitions = New List(Of BeldeTo.TORTERIOGraphObjects.ISHGSingleText)
          For Each Element As ISHGBase In GraphObjects
            If TypeOf Element Is ISHGSingleText Then
              Dim GSText As ISHGSingleText = Element
              If GSText.TextType = ISHGSingleText.TextTypes.SingleText Then
                pTextElementDefinitions.Add(GSText)
              End If
            End If
          Next
        End If
        Return pTextElementDefinitions
      End Get
    End Property
    ''' <summary>
    ''' Everything that is neither an ISHGSingleText nor an ISHGAttribute counts as geometry, so the
    ''' three views together split GraphObjects apart from non-single-text texts.
    ''' </summary>
    Public ReadOnly Property GeometryDefinitions As List(Of ISHGBase)
      Get
        If pGeometryDefinitions Is Nothing Then
          pGeometryDefinitions = New List(Of ISHGBase)
          For Each GeometrySingle As ISHGBase In GraphObjects
            If Not TypeOf GeometrySingle Is ISHGSingleText AndAlso Not TypeOf GeometrySingle Is ISHGAttribute Then
              pGeometryDefinitions.Add(GeometrySingle)
            End If
          Next
        End If
        Return pGeometryDefinitions
      End Get
    End Property

    ''' <summary>
    ''' "GROUP_DEF" is the type tag handed to ISHGBase; the parameterless form leaves the name
    ''' empty.
    ''' </summary>
    Sub New()
      MyBase.new("", "GROUP_DEF")
    End Sub

    Sub New(ByVal Name As String)
      MyBase.new(Name, "GROUP_DEF")
    End Sub

    Public ReadOnly Property GraphObjects() As TORTERIOCollections.TORTERIOHashArrayList
      Get
        Return pGraphObjects
      End Get
    End Property
    <System.ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property GraphObjectType() As BeldeTo.GraphObjectType
      Get
        Return BeldeTo.GraphObjectType.GroupDefinition
      End Get
    End Property

    Public Overrides Sub Draw(g As System.Drawing.Graphics)

    End Sub

    Public Overrides Function GetBounds() As System.Drawing.RectangleF

    End Function

    ''' <summary>
    ''' The screen point is first mapped into CAD coordinates, then measured against this object's
    ''' insertion point; only a distance of 0 or less counts as a hit, so the point must coincide
    ''' with X/Y.
    ''' </summary>
    Public Overrides Function PointInObject(ByVal Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
      Dim BasePoint As TORTERIOGeometrics.TORTERIOPoint = pDocument.TransformPointCAD(Point.ToPointF)
      Dim dist As Double = Math.Math.GetDist2d(Me, BasePoint)
      If dist > 0 Then
        Return False
      Else
        Return True
      End If
    End Function

    Public Overrides Function PointOnObject(ByVal Point As TORTERIOGeometrics.TORTERIOPoint) As Integer
      Return -1
    End Function

    Public Overrides Function AreaIntersects(ByVal area() As TORTERIOGeometrics.TORTERIOPoint) As Boolean

    End Function

    ''' <summary>
    ''' The grip key Name &amp; "CIRC_0" must match the key SelectMe builds from Name &amp; "CIRC_"
    ''' &amp; 0, or the grip stays behind after deselection.
    ''' </summary>
    Public Overrides Sub DeselectMe()
      Document.GripPoints.Remove(Name & "CIRC_0")
      Document.SelectedObjects.Remove(Name)
      pSelected = False
      Document.NotifySelectionChangedSubscribers()
    End Sub



    ''' <summary>
    ''' Does nothing when the name is already in SelectedObjects, so repeated calls add no second
    ''' grip and raise no second notification. With pFixedScreen, the grip sits at the stored screen
    ''' point and is flagged FixedScreen; otherwise it sits at the model X/Y.
    ''' </summary>
    Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)
      If Not Document.SelectedObjects.ContainsKey(Name) Then
        If ShowGripPoints Then
          If pFixedScreen Then
            Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOGeometrics.TORTERIOPoint(pScreenPoint.X, pScreenPoint.Y, 0), Document, -1, Me, pIsReadonly), Name & "CIRC_" & 0)
            DirectCast(Document.GripPoints(Name & "CIRC_" & 0), ISHGGripPoint).FixedScreen = pFixedScreen
          Else
            Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOGeometrics.TORTERIOPoint(X, Y), Document, -1, Me, pIsReadonly), Name & "CIRC_" & 0)
          End If

        End If
        Document.Add2SelectedObject(Me, False, MultiSelect)
        pSelected = True
        Document.NotifySelectionChangedSubscribers()
      End If
    End Sub
    Public Overrides Sub AddChild(ByVal Child As ISHGBase)
      ' The child's name serves as key and the child itself as value. SetAEInfo runs after every change.
      pGraphObjects.Add(Child, Child.Name)
      SetAEInfo()
    End Sub

    ''' <summary>
    ''' Removal goes by name, so a child renamed after AddChild is no longer found under its old
    ''' key.
    ''' </summary>
    Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)
      pGraphObjects.Remove(Child.Name)
      SetAEInfo()
    End Sub

    Public Overrides Sub UpdateChilds()

    End Sub
    ''' <summary>
    ''' Deserialization constructor; all persisted state is restored by the base's
    ''' SetObjectDataInternal, and GetObjectData writes it through the matching
    ''' GetObjectDataInternal.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      SetObjectDataInternal(info, context)
    End Sub
    Public Overridable Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
      GetObjectDataInternal(info, context)
    End Sub
    ''' <summary>
    ''' Runs after the whole object graph is restored, when pLayer is available, and copies its name
    ''' into LayerName so both agree.
    ''' </summary>
    Public Overridable Sub OnDeserialization(sender As Object) Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization
      If pLayer IsNot Nothing Then LayerName = pLayer.Name
    End Sub

    ''' <summary>
    ''' Only stores the pending offset and asks subscribers to repaint with an empty rectangle and
    ''' no object; X/Y are not changed here.
    ''' </summary>
    Public Overrides Sub MoveDelta(Point As TORTERIOGeometrics.TORTERIOPoint)
      pMoveDelta = Point
      Document.NotifySubscribers(New RectangleF, Nothing)
    End Sub

    ''' <summary>
    ''' Drops the pending offset, so a later draw no longer shows the object shifted.
    ''' </summary>
    Public Overrides Sub MoveEnd()
      ' Zuweisung into move function
      pMoveDelta = Nothing
    End Sub

    Public Overrides Sub RotateDelta(radDegree As Double)
    End Sub

    Public Overrides Sub RotateEnd(abort As Boolean)
    End Sub

    ''' <summary>
    ''' A grip numbered above 0 is pinned to the object's Y and kept strictly right of X; with X =
    ''' 10 and the grip dragged to 8 it is set to 11. Any other grip number moves the insertion
    ''' point to Point. Afterwards the grip stored as Name &amp; "Group_1" is synced to the new X/Y,
    ''' and any exception from that lookup is swallowed.
    ''' </summary>
    Public Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOGeometrics.TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
      Dim gp As ISHGGripPoint
      If GripPoint.PointNumer > 0 Then
        GripPoint.Y = Y
        If GripPoint.X <= X Then
          GripPoint.X = X + 1
        End If
      Else
        X = Point.X
        Y = Point.Y
      End If
      Try
        gp = Document.GripPoints(Name & "Group_1")
        If gp IsNot Nothing Then
          gp.X = X
          gp.Y = Y
        End If
      Catch ex As Exception

      End Try

    End Sub
    ''' <summary>
    ''' The copy is created and registered by the document under a name from CopyName. Extents is
    ''' assigned by reference, so both objects share one array and element changes show in both;
    ''' CopyBase then copies the ISHGBase state.
    ''' </summary>
    Public Overrides Function Copy() As Object
      Dim obj As ISHGGroupDefinition = Document.AddGroupDefiniton(CopyName(Name, 0))
      obj.BlockName = BlockName
      obj.Extents = Extents
      CopyBase(obj)
      Return obj
    End Function
    ''' <summary>
    ''' A Group snap point at this object's insertion point is added only when the distance returned
    ''' is below DistMin, which is 0 here.
    ''' </summary>
    Public Sub PopulateSnapPoint(Point As TORTERIOGeometrics.TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
      Dim dist As Double
      Dim DistMin As Double = 0

      dist = Math.Math.GetDist2d(Me, Point)
      If dist < DistMin Then
        Document.SnapPoints.Add(New ISHGSnapPoint(Point:=Me, distance:=dist, snapType:=TORTERIODocuments.ISHGDocument.SnapModeEnum.Group, GDoc:=Document))
      End If


    End Sub

  End Class

  <Serializable()>
  Public Class ISHGHatch
    Inherits ISHGBase
    Implements System.Runtime.Serialization.ISerializable
    Implements System.Runtime.Serialization.IDeserializationCallback
    Implements IGripPointMove
    Implements ISnapPointPopulate

    ''' <summary>
    ''' Parts drawn by Draw; the summary on GeomHatchDefinitions describes them as the elements
    ''' behind the hatch.
    ''' </summary>
    Private pGeomHatchDefinitions As New TORTERIOCollections.TORTERIOHashArrayList
    ''' <summary>
    ''' Each hatch built without a block name gets a fresh GUID string, so unnamed hatches do not
    ''' share a block name; the two-argument constructor overwrites it.
    ''' </summary>
    Private pHatchBlockName As String = Guid.NewGuid.ToString

    <System.ComponentModel.DisplayName("Blockname")> <System.ComponentModel.Category("Geometrie")>
    Public Property HatchBlockName() As String
      Get
        Return pHatchBlockName
      End Get
      Set(ByVal Value As String)
        pHatchBlockName = Value
      End Set
    End Property
    ''' <summary>
    ''' Gibt die Elemente zurück, die sich hinter dem Hatch befinden.
    ''' </summary>
    Public ReadOnly Property GeomHatchDefinitions() As TORTERIOCollections.TORTERIOHashArrayList
      Get
        Return pGeomHatchDefinitions
      End Get
    End Property
    Sub New()
      ' Shares the "GROUP_INS" type tag with the two-argument constructor below.
      MyBase.new("", "GROUP_INS")
    End Sub

    Sub New(ByVal Name As String, Blockname As String)
      MyBase.new(Name, "GROUP_INS")
      pHatchBlockName = Blockname
    End Sub

    <System.ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property GraphObjectType() As BeldeTo.GraphObjectType
      Get
        Return BeldeTo.GraphObjectType.Hatch
      End Get
    End Property

    ''' <summary>
    ''' Nothing is drawn unless the layer is plottable. Before each part is drawn it receives this
    ''' hatch's document, color, matrix and sub-element flag, so parts always render in the hatch's
    ''' context, not their own. An exception in any part stops the rest of the loop silently.
    ''' </summary>
    Public Overrides Sub Draw(g As System.Drawing.Graphics)

      Try
        If LayerPlotable Then
          For Each part As ISHGBase In pGeomHatchDefinitions
            part.Document = Document
            part.Color = Color
            part.Matrix = Matrix
            part.IsGeomGroupSubElement = IsGeomGroupSubElement
            part.Draw(g)
          Next
        End If
      Catch ex As Exception
      End Try

    End Sub

    ''' <summary>
    ''' Looks up by the key the part was stored under in GeomHatchDefinitions.
    ''' </summary>
    Public Function GeomHatchDefinitionsContains(ByVal Key As String) As Boolean
      Return GeomHatchDefinitions.ContainsKey(Key)
    End Function
    Public Overrides Function GetBounds() As System.Drawing.RectangleF

    End Function

    ''' <summary>
    ''' Same exact-hit rule as the group definition: after mapping to CAD coordinates, only a
    ''' distance of 0 or less from X/Y is a hit.
    ''' </summary>
    Public Overrides Function PointInObject(ByVal Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
      Dim BasePoint As TORTERIOGeometrics.TORTERIOPoint = pDocument.TransformPointCAD(Point.ToPointF)
      Dim dist As Double = Math.Math.GetDist2d(Me, BasePoint)
      If dist > 0 Then
        Return False
      Else
        Return True
      End If
    End Function

    Public Overrides Function PointOnObject(ByVal Point As TORTERIOGeometrics.TORTERIOPoint) As Integer
      Return -1
    End Function

    Public Overrides Function AreaIntersects(ByVal area() As TORTERIOGeometrics.TORTERIOPoint) As Boolean

    End Function

    ''' <summary>
    ''' The key Name &amp; "GROUP_INS_0" must match the one SelectMe builds from Name &amp;
    ''' "GROUP_INS_" &amp; 0.
    ''' </summary>
    Public Overrides Sub DeselectMe()
      Document.GripPoints.Remove(Name & "GROUP_INS_0")
      Document.SelectedObjects.Remove(Name)
      pSelected = False
      Document.NotifySelectionChangedSubscribers()
    End Sub



    ''' <summary>
    ''' Idempotent like the group version: nothing happens if the name is already selected; the grip
    ''' goes to the fixed screen point or to model X/Y.
    ''' </summary>
    Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)
      If Not Document.SelectedObjects.ContainsKey(Name) Then
        If ShowGripPoints Then
          If pFixedScreen Then
            Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOGeometrics.TORTERIOPoint(pScreenPoint.X, pScreenPoint.Y, 0), Document, -1, Me, pIsReadonly), Name & "GROUP_INS_" & 0)
            DirectCast(Document.GripPoints(Name & "GROUP_INS_" & 0), ISHGGripPoint).FixedScreen = pFixedScreen
          Else
            Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOGeometrics.TORTERIOPoint(X, Y), Document, -1, Me, pIsReadonly), Name & "GROUP_INS_" & 0)
          End If

        End If
        Document.Add2SelectedObject(Me, False, MultiSelect)
        pSelected = True
        Document.NotifySelectionChangedSubscribers()
      End If
    End Sub
    ''' <summary>
    ''' pChilds is created on first use here. Both key and value are the child's name, so the
    ''' collection holds names, not the child objects.
    ''' </summary>
    Public Overrides Sub AddChild(ByVal Child As ISHGBase)
      If pChilds Is Nothing Then
        pChilds = New TORTERIOCollections.TORTERIOHashArrayList
      End If
      pChilds.Add(Child.Name, Child.Name)
      SetAEInfo()
    End Sub

    Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)
      pChilds.Remove(Child.Name)
      SetAEInfo()
    End Sub

    Public Overrides Sub UpdateChilds()

    End Sub
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      SetObjectDataInternal(info, context)
    End Sub
    Public Overridable Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
      GetObjectDataInternal(info, context)
    End Sub
    Public Overridable Sub OnDeserialization(sender As Object) Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization
      If pLayer IsNot Nothing Then LayerName = pLayer.Name
    End Sub

    Public Overrides Sub MoveDelta(Point As TORTERIOGeometrics.TORTERIOPoint)
      pMoveDelta = Point
      Document.NotifySubscribers(New RectangleF, Nothing)
    End Sub

    Public Overrides Sub MoveEnd()
      ' Zuweisung into move function
      pMoveDelta = Nothing
    End Sub

    Public Overrides Sub RotateDelta(radDegree As Double)
    End Sub

    Public Overrides Sub RotateEnd(abort As Boolean)
    End Sub

    ''' <summary>
    ''' Same grip rule as the group definition: grips numbered above 0 stay on Y and right of X,
    ''' other grips move the insertion point, and the "Group_1" grip follows with errors ignored.
    ''' </summary>
    Public Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOGeometrics.TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
      Dim gp As ISHGGripPoint
      If GripPoint.PointNumer > 0 Then
        GripPoint.Y = Y
        If GripPoint.X <= X Then
          GripPoint.X = X + 1
        End If
      Else
        X = Point.X
        Y = Point.Y
      End If
      Try
        gp = Document.GripPoints(Name & "Group_1")
        If gp IsNot Nothing Then
          gp.X = X
          gp.Y = Y
        End If
      Catch ex As Exception

      End Try

    End Sub
    ''' <summary>
    ''' The new hatch is registered through Document.AddHatch with a copied name and this object's
    ''' BlockName; CopyBase then carries over the shared base state.
    ''' </summary>
    Public Overrides Function Copy() As Object
      Dim obj As ISHGHatch = Document.AddHatch(CopyName(Name, 0), BlockName)
      CopyBase(obj)
      Return obj
    End Function
    Public Sub PopulateSnapPoint(Point As TORTERIOGeometrics.TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
      Dim dist As Double
      Dim DistMin As Double = 0

      dist = Math.Math.GetDist2d(Me, Point)
      If dist < DistMin Then
        Document.SnapPoints.Add(New ISHGSnapPoint(Point:=Me, distance:=dist, snapType:=TORTERIODocuments.ISHGDocument.SnapModeEnum.Group, GDoc:=Document))
      End If
    End Sub
  End Class

  ''' <summary>
  ''' A snap marker: a point in model coordinates, plus the object it came from, its distance and
  ''' its snap mode, drawn as a fixed-size square in screen pixels.
  ''' </summary>
  Public Class ISHGSnapPoint
    Inherits TORTERIOGeometrics.TORTERIOPoint

    ''' <summary>
    ''' Hit box and drawn square in screen pixels, centered on the transformed point, so the marker
    ''' keeps its size at any zoom.
    ''' </summary>
    Private pSize As Size = New Size(10, 10)
    Private pColor As Color
    Private pSelectedColor As Color = System.Drawing.Color.Red
    Private pDocument As BeldeTo.TORTERIODocuments.ISHGDocument
    Private pLineWidth As Integer = 2
    Private pAttachedPoint As TORTERIOGeometrics.TORTERIOPoint
    Private pIsMouseNear As Boolean = False
    Private pBaseObject As Object
    Private pPointNumber As Integer = -1
    Private pFixedScreen As Boolean = False
    Private pMoveBasePoint As TORTERIOGeometrics.TORTERIOPoint
    Private pReadonly As Boolean = False
    ''' <summary>
    ''' A snap point from the parameterless constructor keeps Distance at Double.MaxValue and
    ''' SnapType at None.
    ''' </summary>
    Private pDistance As Double = Double.MaxValue
    Private pSnapType As TORTERIODocuments.ISHGDocument.SnapModeEnum = TORTERIODocuments.ISHGDocument.SnapModeEnum.None

    Public Property Color As Color
      Get
        Return pColor
      End Get
      Set(ByVal value As Color)
        pColor = value
      End Set
    End Property
    Public Property SelectedColor As Color
      Get
        Return pSelectedColor
      End Get
      Set(ByVal value As Color)
        pSelectedColor = value
      End Set
    End Property
    Public ReadOnly Property Document As BeldeTo.TORTERIODocuments.ISHGDocument
      Get
        Return pDocument
      End Get
    End Property
    Public Property LineWidth As Integer
      Get
        Return pLineWidth
      End Get
      Set(ByVal value As Integer)
        pLineWidth = value
      End Set
    End Property
    Public Property AttachedPoint As TORTERIOGeometrics.TORTERIOPoint
      Get
        Return pAttachedPoint
      End Get
      Set(ByVal value As TORTERIOGeometrics.TORTERIOPoint)
        pAttachedPoint = value
      End Set
    End Property
    Public Property FixedScreen As Boolean
      Get
        Return pFixedScreen
      End Get
      Set(ByVal value As Boolean)
        pFixedScreen = value
      End Set
    End Property
    Public Property MoveBasePoint As TORTERIOGeometrics.TORTERIOPoint
      Get
        Return pMoveBasePoint
      End Get
      Set(ByVal value As TORTERIOGeometrics.TORTERIOPoint)
        pMoveBasePoint = value
      End Set
    End Property

    Public ReadOnly Property BaseObject As Object
      Get
        Return pBaseObject
      End Get
    End Property
    Public ReadOnly Property PointNumer As Integer
      Get
        Return pPointNumber
      End Get
    End Property
    Public ReadOnly Property Distance As Double
      Get
        Return pDistance
      End Get
    End Property

    Public ReadOnly Property SnapType As TORTERIODocuments.ISHGDocument.SnapModeEnum
      Get
        Return pSnapType
      End Get
    End Property

    Public Sub New()
      MyBase.New
      pColor = System.Drawing.Color.Blue
    End Sub

    ''' <summary>
    ''' Copies the coordinates and also keeps a reference to the source as AttachedPoint; PointNumer
    ''' stays -1 and BaseObject stays Nothing with this constructor.
    ''' </summary>
    Public Sub New(ByRef Point As TORTERIOGeometrics.TORTERIOPoint, ByVal distance As Double, ByVal snapType As TORTERIODocuments.ISHGDocument.SnapModeEnum, ByRef GDoc As TORTERIODocuments.ISHGDocument)
      MyBase.New
      X = Point.X
      Y = Point.Y
      pAttachedPoint = Point
      pDocument = GDoc
      pSnapType = snapType
      pDistance = distance
      pColor = System.Drawing.Color.Blue
    End Sub

    ''' <summary>
    ''' The square's corner is the transformed center minus half the size, rounded by CInt: a center
    ''' of (100.4, 50.6) gives corner (95, 46) and a 10 by 10 square. The pen is always orange,
    ''' whatever Color or SelectedColor hold.
    ''' </summary>
    Public Sub Draw(ByRef g As System.Drawing.Graphics)
      If Document IsNot Nothing Then

        Dim ptf As PointF = Document.TransformPoint(Me)
        Dim pt_rect As New Rectangle(CInt(ptf.X - pSize.Width / 2), CInt(ptf.Y - pSize.Height / 2), pSize.Width, pSize.Height)
        Using pen As New Pen(System.Drawing.Color.Orange, LineWidth)
          g.DrawRectangle(pen, pt_rect)
        End Using

      End If
    End Sub

    ''' <summary>
    ''' Both the mouse point and this marker are mapped to screen pixels before comparison, so the
    ''' test does not depend on the drawing scale.
    ''' </summary>
    Public Function IsMouseNear(Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
      Dim ptfGrip As PointF = Document.TransformPoint(Point)
      Dim ptfSnap As PointF = Document.TransformPoint(Me)
      Dim g As Graphics = Document.Graph

      ' Only when the view is rotated and a clip rectangle exists is the shared Graphics clipped
      ' and rotated. The rectangle's top comes from ClipRect(1).Y and its height is ClipRect(0).Y
      ' minus ClipRect(1).Y, which is positive only when point 0 has the larger Y.
      If pDocument.Rotation <> 0 AndAlso pDocument.ClipRect IsNot Nothing Then
        Dim GDiv() As PointF = New PointF(1) {}
        GDiv(0) = New PointF(Document.ClipRect(0).X, Document.ClipRect(0).Y)
        GDiv(1) = New PointF(Document.ClipRect(1).X, Document.ClipRect(1).Y)
        Dim CRect = New RectangleF(GDiv(0).X, GDiv(1).Y, GDiv(1).X - GDiv(0).X, GDiv(0).Y - GDiv(1).Y)
        Document.Graph.SetClip(CRect)
        Dim Center As New PointF(CSng(Document.ClipRect(0).X + (Document.ClipRect(1).X - Document.ClipRect(0).X) / 2),
                                  CSng(Document.ClipRect(1).Y + (Document.ClipRect(0).Y - Document.ClipRect(1).Y) / 2))
        Dim myMatrixT As New System.Drawing.Drawing2D.Matrix
        ' Rotation is in radians and is turned into degrees with its sign flipped; Rotation = π/2
        ' rotates by -90 degrees about the clip center.
        myMatrixT.RotateAt(-CSng((pDocument.Rotation / (2 * System.Math.PI)) * 360), Center)
        g.Transform = myMatrixT
        myMatrixT.Dispose()
      End If

      Dim bln_Return As Boolean = False
      ' The bounds are strict: with the marker at (100, 100) and size 10, a mouse at (104, 97) is
      ' near, while (105, 100) is not.
      If ptfGrip.X > ptfSnap.X - pSize.Width / 2 AndAlso ptfGrip.X < ptfSnap.X + pSize.Width / 2 Then
        If ptfGrip.Y > ptfSnap.Y - pSize.Height / 2 AndAlso ptfGrip.Y < ptfSnap.Y + pSize.Height / 2 Then
          bln_Return = True
          If Not pIsMouseNear Then
            pIsMouseNear = True
            Draw(g)
          End If
        End If
      End If
      ' Redraws only on the change from near to not near, paired with the redraw above on
      ' entering, so hovering without moving does not repaint.
      If pIsMouseNear <> bln_Return AndAlso Not bln_Return Then
        pIsMouseNear = False
        Draw(g)
      End If
      ' Clears the rotation set above so later drawing on the shared Graphics is not rotated.
      g.ResetTransform()
      Return bln_Return
    End Function
    Public Sub Move(ByRef Point As TORTERIOGeometrics.TORTERIOPoint)

    End Sub


  End Class

End Namespace
