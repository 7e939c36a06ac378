Imports System.Drawing
Imports TORTERIO.TORTERIOGeometrics
Imports System.Runtime.Serialization
Imports TORTERIO.BeldeTo.TORTERIODocuments

Namespace TORTERIOGraphObjects
<Serializable()> _
Public Class ISHGGroupInstance
    Inherits ISHGBase
    Implements ISerializable, IDeserializationCallback
    Implements IGripPointMove
    Implements ISnapPointPopulate

    Private pFilled As Boolean = False
    Private pBasePoint As TORTERIOPoint
    Private pScaleX As Double = 1.0
    Private pScaleY As Double = 1.0
    <NonSerialized()>
    Private pInRotate As Boolean = False
    <NonSerialized()>
    Private pRotateDelta As Double = 0.0
    Private pAttributes As ArrayList
    <NonSerialized()>
    Private pAttributesSynced As Boolean = False
    <NonSerialized()>
    Private pTextElements As List(Of ISHGSingleText)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ISHGGroupInstance"/> class.
    ''' </summary>
    Public Sub New()
        MyBase.New("", "GROUP_INS")
        pBlockName = ""
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ISHGGroupInstance"/> class.
    ''' </summary>
    ''' <param name="Name">The name.</param>
    ''' <param name="BlockName">Name of the block.</param>
    ''' <param name="Point">The point.</param>
    Public Sub New(Name As String, BlockName As String, Point As TORTERIOPoint)
        MyBase.New(Name, "GROUP_INS")
        With Point
            X = .X
            Y = .Y
            Z = .Z
        End With
        pBasePoint = Point
        pBlockName = BlockName
    End Sub

    ''' <summary>
    ''' Gets or sets the x.
    ''' </summary>
    ''' <value>
    ''' The x.
    ''' </value>
    <ComponentModel.DisplayName("X")>
    <ComponentModel.Category("Geometrie")>
    Public Overrides Property X() As Double
        Get
            Return MyBase.X
        End Get
        Set(value As Double)
            MyBase.X = value
            ' Clearing Matrix makes Draw rebuild the transform from the current values; the same
            ' applies to the other geometry setters.
            Matrix = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the y.
    ''' </summary>
    ''' <value>
    ''' The y.
    ''' </value>
    <ComponentModel.DisplayName("Y")>
    <ComponentModel.Category("Geometrie")>
    Public Overrides Property Y() As Double
        Get
            Return MyBase.Y
        End Get
        Set(value As Double)
            MyBase.Y = value
            Matrix = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the z.
    ''' </summary>
    ''' <value>
    ''' The z.
    ''' </value>
    <ComponentModel.DisplayName("Z")>
    <ComponentModel.Category("Geometrie")>
    Public Overrides Property Z() As Double
        Get
            Return MyBase.Z
        End Get
        Set(value As Double)
            MyBase.Z = value
            Matrix = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the rotation absolut in radiant.
    ''' </summary>
    ''' <value>
    ''' The rotation.
    ''' </value>
    <ComponentModel.DisplayName("Rotation")>
    <ComponentModel.Category("Geometrie")>
    Public Overrides Property Rotation() As Double
        Get
            ' While a rotation is in progress this includes the uncommitted pRotateDelta.
            ' RotateEnd adds it to pRot and zeroes it, so a committed rotation reports the same
            ' value afterwards.
            Return MyBase.Rotation + pRotateDelta
        End Get
        Set(value As Double)
            MyBase.Rotation = value
            Matrix = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the base point.
    ''' </summary>
    ''' <value>
    ''' The base point.
    ''' </value>
    <ComponentModel.DisplayName("BasisPunkt")>
    <ComponentModel.Category("Geometrie")>
    Public Property BasePoint() As TORTERIOPoint
        Get
            Return pBasePoint
        End Get
        Set(value As TORTERIOPoint)
            ' Only this setter and the constructor write pBasePoint; the X, Y and Z setters leave
            ' it unchanged. Copy and PopulateSnapPoint read BasePoint.
            pBasePoint = value
            X = pBasePoint.X
            Y = pBasePoint.Y
            Z = pBasePoint.Z
            SetAEInfo()
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the scale x.
    ''' </summary>
    ''' <value>
    ''' The scale x.
    ''' </value>
    <ComponentModel.DisplayName("Skalierung X")>
    <ComponentModel.Category("Geometrie")>
    Public Property ScaleX() As Double
        Get
            Return pScaleX
        End Get
        Set(value As Double)
            pScaleX = value
            Matrix = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the scale y.
    ''' </summary>
    ''' <value>
    ''' The scale y.
    ''' </value>
    <ComponentModel.DisplayName("Skalierung Y")>
    <ComponentModel.Category("Geometrie")>
    Public Property ScaleY() As Double
        Get
            Return pScaleY
        End Get
        Set(value As Double)
            pScaleY = value
            Matrix = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Gets the attributes.
    ''' </summary>
    ''' <value>
    ''' The attributes.
    ''' </value>
    <ComponentModel.Browsable(False)>
    Public Property Attributes As ArrayList
        Get
            ' Never returns Nothing, since an empty list is created on first access.
            If pAttributes Is Nothing Then
                pAttributes = New ArrayList()
            End If
            Return pAttributes
        End Get
        Set(value As ArrayList)
            pAttributes = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the type of the graph object.
    ''' </summary>
    ''' <value>
    ''' The type of the graph object.
    ''' </value>
    <ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
        Get
            Return BeldeTo.GraphObjectType.GroupInstance
        End Get
    End Property

    ''' <summary>
    ''' Refreshes the attribute values.
    ''' </summary>
    Public Sub RefreshAttributeValues()
        ' Without AttachedObjects, attribute texts keep their current values.
        If Not AttachedObjects Is Nothing Then
            For Each attr As ISHGAttribute In Attributes
                ' Each attribute takes the theme field value under its AcadTag, written only when
                ' it differs. A failing lookup is swallowed so the remaining attributes are still
                ' refreshed.
                Try
                    Dim name As String = attr.AcadTag
                    Dim dict As TORTERIOCollections.TORTERIOStringDictonary = AttachedObjects.ThemeFieldValColl
                    If Not dict Is Nothing Then
                        If Not attr.Text = dict(name) Then attr.Text = dict(name)
                    End If
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Updates the attribute parents.
    ''' </summary>
    Private Sub UpdateAttributeParents()
        If Not Attributes Is Nothing AndAlso Attributes.Count > 0 Then
            For Each att As ISHGAttribute In Attributes
                att.Parent = Me
                att.ParentElementName = Name
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gets the text elements.
    ''' </summary>
    ''' <value>
    ''' The text elements.
    ''' </value>
    Private ReadOnly Property TextElements As List(Of ISHGSingleText)
        Get
            ' The cached list is rebuilt only when it is missing or shorter than Attributes, so
            ' removing or swapping attributes keeps the old list. Union drops duplicates,
            ' definition texts come first, and every attribute must be an ISHGSingleText or the
            ' DirectCast throws.
            If pTextElements Is Nothing OrElse (Not Attributes Is Nothing AndAlso pTextElements.Count < Attributes.Count) Then
                Dim gDefinition As ISHGGroupDefinition = DirectCast(Document.GeomGroupDefinitions(BlockName), ISHGGroupDefinition)
                pTextElements = New List(Of ISHGSingleText)(gDefinition.TextElementDefinitions.Union(Attributes.Cast(Of Object).[Select](Function(elemAtt) DirectCast(elemAtt, ISHGSingleText))))
            End If
            Return pTextElements
        End Get
    End Property

    ''' <summary>
    ''' Draws the specified g.
    ''' </summary>
    ''' <param name="g">The g.</param>
    Public Overrides Sub Draw(g As Graphics)
        ' Nothing is drawn when the definition is missing or has an extent error.
        If Document.GeomGroupDefinitions.ContainsKey(BlockName) AndAlso Not ExtendError() Then
            ' Culling applies only on screen; when printing, every instance is drawn.
            If Not Document.IsPrinting Then
                'Ausdehnung der Gruppe ermitteln
                Dim BlockScreenArea As PointF() = ExtendsScreen()
                'Gruppe nicht rotiert und klein > Nicht zeichnen
                If System.Math.Abs(BlockScreenArea(0).X - BlockScreenArea(2).X) < 5 AndAlso System.Math.Abs(BlockScreenArea(0).Y - BlockScreenArea(2).Y) < 5 Then
                    Exit Sub
                End If

                If Not Document.Rotation = 0 Then
                    ' The block corners are turned back by the document rotation around its null
                    ' point before the overlap test against ViewPortScreen.
                    BlockScreenArea = Math.Math.RotatePoints(Document.RotationNullPoint.ToPointF, BlockScreenArea, -Document.Rotation)
                End If

                'Gruppe außerhalb des sichtbaren Bereiches > Nicht zeichnen!
                Dim Vp As TORTERIOPoint() = Document.ViewPortScreen.ToPointArray

                Dim aQuad As New BeldeTo.Math.RectangleIntersectionTest.Quadrilateral(BlockScreenArea(0), BlockScreenArea(1),
                                                                                            BlockScreenArea(2), BlockScreenArea(3))
                Dim vpQuad As New BeldeTo.Math.RectangleIntersectionTest.Quadrilateral(Vp(0).ToPointF, Vp(1).ToPointF,
                                                                                            Vp(2).ToPointF, Vp(3).ToPointF)

                If BeldeTo.Math.RectangleIntersectionTest.IntersectionTest.CheckRectRectIntersection(aQuad, vpQuad) = False Then
                    Exit Sub
                End If
            End If

            Dim gDefinition As ISHGGroupDefinition = DirectCast(Document.GeomGroupDefinitions(BlockName), ISHGGroupDefinition)

            ' The matrix is cached while no move is pending. During a move it is rebuilt on every
            ' draw with the offset, and the X/Y setters in MoveEnd clear it so the next draw drops
            ' the offset.
            If pMoveDelta Is Nothing AndAlso Matrix Is Nothing Then
                Matrix = New Matrix3(X, Y, ScaleX, ScaleY, Rotation)
            ElseIf Not pMoveDelta Is Nothing Then
                Matrix = New Matrix3(X + pMoveDelta.X, Y + pMoveDelta.Y, ScaleX, ScaleY, Rotation)
            End If

            ' The border is drawn before the geometry and texts, so they paint over its fill.
            If pSelected Then
                DrawSelectionBorder(g)
            End If

            ' These elements belong to the block definition and are shared by every instance with
            ' the same BlockName, so Document and Matrix are set again right before each Draw.
            ' ColorInt is only overwritten for elements with UseAcadInstColor.
            For Each graphElement As ISHGBase In gDefinition.GeometryDefinitions
                If graphElement.UseAcadInstColor Then graphElement.ColorInt = ColorInt
                graphElement.IsGeomGroupSubElement = True
                graphElement.Document = Document
                graphElement.Matrix = Matrix
                graphElement.Draw(g)
            Next

            'We are currently developing with VS 2010 and the Win7SP1 SDK because we want to support Win XP & 7. 
            'The SDK only provides a Windows7-only native TextRenderer. A workaround to still use the native renderer 
            'under Win7/Vista and the GDI+ rendering wehn running under Win XP is to implement your own native rendering provider class 
            'as it was published by Microsoft on http://msdn.microsoft.com/en-us/windows7sdk-downloads.aspx under "Community Content".
            'Here is the code for it: http://www.microsoft.com/downloads/details.aspx?FamilyId=7ce0a5de-8014-444e-8c3b-7dc0fcb0eb11&displaylang=en
            Using textRenderer As New NativeTextRenderer(g, Document.IsPrinting)
                For Each textElement As ISHGSingleText In TextElements
                    textElement.BlockName = BlockName
                    If textElement.UseAcadInstColor Then textElement.ColorInt = ColorInt
                    textElement.IsGeomGroupSubElement = True
                    textElement.Document = Document
                    textElement.Matrix = Matrix
                    ' Elements with empty text are skipped, so unfilled attributes draw nothing.
                    If Not textElement.Text = String.Empty Then
                        textElement.Draw(textRenderer)
                    End If
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Draws the selection border.
    ''' </summary>
    ''' <param name="g">The g.</param>
    Public Sub DrawSelectionBorder(g As Graphics)
        ' Any failure here is swallowed and leaves the border undrawn.
        Try
            If Not ExtendError() Then
                Dim ScreenArea As PointF() = ExtendsScreen()
                If Not ScreenArea Is Nothing Then
                    Dim basePoint As TORTERIOPoint = TORTERIOPoint.FromPointF(Document.TransformPoint(Me))
                    For i As Integer = 0 To ScreenArea.Length - 1
                        ' Corners are turned by Rotation around the screen base point, padded by
                        ' grl pixels, then turned back by the same angle. The padding therefore
                        ' follows the instance's own axes.
                        ScreenArea(i) = Math.Math.RotateVector(basePoint, TORTERIOPoint.FromPointF(ScreenArea(i)), Math.Math.DegreeToRad(Rotation)).ToPointF
                    Next
                    Dim grl As Single = 2

                    Dim BlockRectArea(3) As PointF
                    ' Example with grl = 2: corner 0 at (100,50) becomes (98,52), and corner 2 at
                    ' (140,10) becomes (142,8).
                    BlockRectArea(0) = New PointF(ScreenArea(0).X - grl, ScreenArea(0).Y + grl)
                    BlockRectArea(1) = New PointF(ScreenArea(1).X + grl, ScreenArea(1).Y + grl)
                    BlockRectArea(2) = New PointF(ScreenArea(2).X + grl, ScreenArea(2).Y - grl)
                    BlockRectArea(3) = New PointF(ScreenArea(3).X - grl, ScreenArea(3).Y - grl)

                    For i As Integer = 0 To ScreenArea.Length - 1
                        BlockRectArea(i) = Math.Math.RotateVector(basePoint, TORTERIOPoint.FromPointF(BlockRectArea(i)), Math.Math.DegreeToRad(Rotation * -1)).ToPointF
                    Next

                    Using fillBrush As New SolidBrush(Color.FromArgb(128, 200, 0, 0))
                        g.FillPolygon(fillBrush, BlockRectArea)
                    End Using
                    Using borderPen As New Pen(Color.Red, 2)
                        g.DrawPolygon(borderPen, BlockRectArea)
                    End Using
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Gets the bounds.
    ''' </summary>
    ''' <returns>RectangleF.</returns>
    Public Overrides Function GetBounds() As System.Drawing.RectangleF
        Dim Bounds As TORTERIOPoint() = Extends()
        If Not Bounds Is Nothing AndAlso Bounds.Length > 1 Then
            ' Width and height are the edge lengths from corner 0, so for a rotated instance they
            ' differ from the axis-aligned span of the corners.
            Dim width As Double = Math.Math.GetDist2d(Bounds(1), Bounds(0))
            Dim height As Double = Math.Math.GetDist2d(Bounds(3), Bounds(0))
            Return (New RectangleF(Bounds(0).X, Bounds(0).Y, width, height))
        Else
            Return New RectangleF(CSng(X), CSng(Y), 0, 0)
        End If
    End Function

    ''' <summary>
    ''' Points the in object.
    ''' </summary>
    ''' <param name="Point">The point.</param>
    ''' <returns><c>true</c> if point is in object <c>false</c> otherwise.</returns>
    Public Overrides Function PointInObject(Point As TORTERIOPoint) As Boolean
        If Not ExtendError() Then
            Dim testPoint As TORTERIOPoint = Document.TransformPointCAD(Point)
            If Not testPoint Is Nothing Then
                If Document.GeomGroupDefinitions.ContainsKey(BlockName) Then
                    Dim Bounds As TORTERIOPoint() = Extends()
                    If Not Bounds Is Nothing AndAlso Bounds.Length > 1 Then
                        ' Only a result of 1 counts as inside. The point is first converted with
                        ' TransformPointCAD into the coordinates Extends returns.
                        Return Math.Math.PointInArea(testPoint, Bounds) = 1
                    End If
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Points the on object.
    ''' </summary>
    ''' <param name="Point">The point.</param>
    ''' <returns>System.Int32.</returns>
    Public Overrides Function PointOnObject(Point As TORTERIOPoint) As Integer
        ' Always -1 for this type.
        Return -1
    End Function

    ''' <summary>
    ''' Areas the intersects.
    ''' </summary>
    ''' <param name="area">The area.</param>
    ''' <returns><c>true</c> if area intersects, <c>false</c> otherwise.</returns>
    Public Overrides Function AreaIntersects(area As TORTERIOPoint()) As Boolean

    End Function

    ''' <summary>
    ''' Gets the extent points.
    ''' </summary>
    ''' <returns>TORTERIOPoint().</returns>
    Public Overloads Function Extends() As TORTERIOPoint()
        If Document.GeomGroupDefinitions.ContainsKey(BlockName) Then
            Dim GDefinition As ISHGGroupDefinition = DirectCast(Document.GeomGroupDefinitions(BlockName), BeldeTo.TORTERIOGraphObjects.ISHGGroupDefinition)
            If Not GDefinition.Extents Is Nothing Then
                Dim ptList As New List(Of TORTERIOPoint)

                ' Corners in order: Extents(0), (max X, min Y), Extents(1), (min X, max Y). Points
                ' 0 and 2 are diagonal, and 1 and 3 are the neighbours of 0.
                ptList.Add(GDefinition.Extents(0))
                ptList.Add(New TORTERIOPoint(GDefinition.Extents(1).X, GDefinition.Extents(0).Y))
                ptList.Add(GDefinition.Extents(1))
                ptList.Add(New TORTERIOPoint(GDefinition.Extents(0).X, GDefinition.Extents(1).Y))

                ' Built from the committed X, Y, scale and rotation, not from the cached Matrix,
                ' so the extents ignore any pending pMoveDelta.
                Dim Mat As New Matrix3(X, Y, ScaleX, ScaleY, Rotation)
                Dim points As TORTERIOPoint() = Mat.ConvertPoints(ptList.ToArray)

                Return points
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Extends the screen points.
    ''' </summary>
    ''' <returns>PointF().</returns>
    Public Overloads Function ExtendsScreen() As PointF()
        Dim points() As TORTERIOPoint = Extends()

        Return Document.TransformPoints(points)
    End Function

    ''' <summary>
    ''' Extends the screen points.
    ''' </summary>
    ''' <param name="tbase">The tbase.</param>
    ''' <returns>PointF().</returns>
    Public Overloads Shared Function ExtendsScreen(tbase As ISHGGroupInstance) As PointF()
        Dim points() As TORTERIOPoint = tbase.Extends

        Return tbase.Document.TransformPoints(points)
    End Function

    ''' <summary>
    ''' Deselects me.
    ''' </summary>
    Public Overrides Sub DeselectMe()
        Document.GripPoints.Remove(Name & "GROUP_INS_0")
        For Each attr As ISHGAttribute In Attributes
            If Not attr.Invisible Then
                Document.GripPoints.Remove(Name & "__" & attr.Name & "_" & "ATT_GROUP_INS_" & 0)
            End If
        Next
        Document.SelectedObjects.Remove(Name)
        pSelected = False
        Document.NotifySelectionChangedSubscribers()
    End Sub

    ''' <summary>
    ''' Selects me.
    ''' </summary>
    ''' <param name="MultiSelect">if set to <c>true</c> [multi select].</param>
    Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
        'Falls nicht schon enthalten, hinzufügen und GripPoints erstellen.
        If Not Document.SelectedObjects.ContainsKey(Name) AndAlso Not ExtendError() Then
            ' Grips depend on ShowGripPoints, but the instance is selected either way.
            If ShowGripPoints Then
                Dim gripPoint As ISHGGripPoint
                gripPoint = New ISHGGripPoint(New TORTERIOPoint(X, Y), Document, -1, Me, pIsReadonly)
                gripPoint.ShapeStyle = ISHGGripPoint.GripPointShapeStyle.Round
                ' This key pattern must match DeselectMe, DrawGripPoints and MoveGripPoint.
                ' Example: instance "G1" with attribute "TAG" uses "G1GROUP_INS_0" and
                ' "G1__TAG_ATT_GROUP_INS_0". Keys are built from names, so renaming while selected
                ' leaves the grips under the old keys.
                Document.GripPoints.Add(gripPoint, Name & "GROUP_INS_" & 0)

                'Für jedes Textattribut einen GripPoint hinzufügen
                For Each attr As ISHGAttribute In Attributes
                    If Not attr.Invisible Then
                        ' Attribute grips sit at the attribute offset added to the insertion
                        ' point, without scale or rotation. MoveGripPoint stores the offset back
                        ' the same way.
                        gripPoint = New ISHGGripPoint(New TORTERIOPoint(attr.X + X, attr.Y + Y), Document, -1, Me, pIsReadonly)
                        gripPoint.Tag = attr
                        gripPoint.ShapeStyle = ISHGGripPoint.GripPointShapeStyle.Triangle
                        Document.GripPoints.Add(gripPoint, Name & "__" & attr.Name & "_" & "ATT_GROUP_INS_" & 0)
                    End If
                Next
            End If
            Document.Add2SelectedObject(Me, False, MultiSelect)
            pSelected = True
            Document.NotifySelectionChangedSubscribers()
        End If
    End Sub

    ''' <summary>
    ''' Draws the grip points.
    ''' </summary>
    Public Sub DrawGripPoints()
        If ShowGripPoints Then
            ' The insertion grip key stands for the whole set. Attribute grips are only added when
            ' it is missing and only removed when it is present.
            If Not Document.GripPoints.ContainsKey(Name & "GROUP_INS_0") Then
                Dim gripPoint As ISHGGripPoint
                gripPoint = New ISHGGripPoint(New TORTERIOPoint(X, Y), Document, -1, Me, pIsReadonly)
                gripPoint.ShapeStyle = ISHGGripPoint.GripPointShapeStyle.Round
                Document.GripPoints.Add(gripPoint, Name & "GROUP_INS_" & 0)

                For Each attr As ISHGAttribute In Attributes
                    If Not attr.Invisible Then
                        If Not Document.GripPoints.ContainsKey(Name & "__" & attr.Name & "_" & "ATT_GROUP_INS_" & 0) Then
                            gripPoint = New ISHGGripPoint(New TORTERIOPoint(attr.X + X, attr.Y + Y), Document, -1, Me, pIsReadonly)
                            gripPoint.Tag = attr
                            gripPoint.ShapeStyle = ISHGGripPoint.GripPointShapeStyle.Triangle
                            Document.GripPoints.Add(gripPoint, Name & "__" & attr.Name & "_" & "ATT_GROUP_INS_" & 0)
                        End If
                    End If
                Next
            End If
        Else
            If Document.GripPoints.ContainsKey(Name & "GROUP_INS_0") Then
                Document.GripPoints.Remove(Name & "GROUP_INS_0")
                For Each attr As ISHGAttribute In Attributes
                    If Not attr.Invisible AndAlso Document.GripPoints.ContainsKey(Name & "__" & attr.Name & "_" & "ATT_GROUP_INS_" & 0) Then
                        Document.GripPoints.Remove(Name & "__" & attr.Name & "_" & "ATT_GROUP_INS_" & 0)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the child.
    ''' </summary>
    ''' <param name="Child">The child.</param>
    Public Overrides Sub AddChild(Child As ISHGBase)
        If pChilds Is Nothing Then
            pChilds = New TORTERIO.TORTERIOCollections.TORTERIOHashArrayList
        End If
        pChilds.Add(Child.Name, Child.Name)
        SetAEInfo()
    End Sub

    ''' <summary>
    ''' Removes the child.
    ''' </summary>
    ''' <param name="Child">The child.</param>
    Public Overrides Sub RemoveChild(Child As ISHGBase)
        ' Depends on AddChild having run first, since pChilds is only created there.
        pChilds.Remove(Child.Name)
        SetAEInfo()
    End Sub

    ''' <summary>
    ''' Updates the childs.
    ''' </summary>
    Public Overrides Sub UpdateChilds()

    End Sub

#Region "Serialisierung"
    ''' <summary>
    ''' Initialisiert eine neue Instanz der <see cref="ISHGGroupInstance"/> Klasse, deserialisiert es mit den angegebenen
    ''' SerializationInfo und StreamingContext.
    ''' </summary>
    ''' <param name="info">Die <see cref="SerializationInfo"/> Instanz, die zum deserialisiert werden das Objekt zu speichern.</param>
    ''' <param name="context">Die <see cref="StreamingContext"/> Instanz, die enthält die Quelle der
    ''' der ihre dieses Objekt zu deserialisiert wird.</param>
    Public Sub New(info As SerializationInfo, context As StreamingContext)
        SetObjectDataInternal(info, context)
    End Sub

    ''' <summary>
    ''' Füllt den angegebenen info-Wert <see cref="SerializationInfo"/> mit den Daten, die die zu diesem Objekt serialisiert.
    ''' </summary>
    ''' <param name="info">Die <see cref="SerializationInfo"/> zu füllen zu serialisiert.</param>
    ''' <param name="context">Die <see cref="StreamingContext"/> dieser serialisiert gespeichert werden soll.</param>
    Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
        GetObjectDataInternal(info, context)
    End Sub

    ''' <summary>
    ''' Wird abgerufen, wenn die Deserialisierung ist toal.
    ''' </summary>
    ''' <param name="sender">Der Absender des Ereignisses.</param>
    Public Overridable Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization
        If Not pLayer Is Nothing Then
            LayerName = pLayer.Name
        End If

        ' Values are refreshed first, then each attribute is linked back to this instance and its
        ' current Name.
        RefreshAttributeValues()
        UpdateAttributeParents()
    End Sub
#End Region

    ''' <summary>
    ''' Populates the snap point.
    ''' </summary>
    ''' <param name="Point">The point.</param>
    Public Sub PopulateSnapPoint(Point As TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
        ' Only the insertion point is offered for snapping, taken from BasePoint.
        Dim snapPoint As ISHGSnapPoint = New ISHGSnapPoint(BasePoint, 0, ISHGDocument.SnapModeEnum.Insertion, Document)
        Document.SnapPoints.Add(snapPoint)
    End Sub

    ''' <summary>
    ''' Moves the delta.
    ''' </summary>
    ''' <param name="Point">The point.</param>
    Public Overrides Sub MoveDelta(Point As TORTERIOPoint)
        pMoveDelta = Point
        Document.NotifySubscribers(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Moves the end.
    ''' </summary>
    Public Overrides Sub MoveEnd()
        ' Requires a preceding MoveDelta, since a Nothing pMoveDelta throws here. X and Y are
        ' applied before pMoveDelta is cleared, and each setter clears Matrix.
        Me.X += pMoveDelta.X
        Me.Y += pMoveDelta.Y
        pMoveDelta = Nothing
    End Sub

    ''' <summary>
    ''' Moves the grip point.
    ''' </summary>
    ''' <param name="GripPoint">The grip point.</param>
    ''' <param name="Point">The point.</param>
    Public Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
        If GripPoint.Tag Is Nothing Then
            ' A Tag of Nothing marks the insertion grip. Its shift is applied to every visible
            ' attribute grip so they keep their offsets, and invisible attributes have no grip.
            Dim dX As Double = Point.X - X
            Dim dY As Double = Point.Y - Y
            X = Point.X
            Y = Point.Y

            For Each attr As ISHGAttribute In Attributes
                If Not attr.Invisible Then
                    Dim pkey As String = Name & "__" & attr.Name & "_" & "ATT_GROUP_INS_" & 0
                    If Document.GripPoints.ContainsKey(pkey) Then
                        Dim attGripPoint As ISHGGripPoint = DirectCast(Document.GripPoints(pkey), ISHGGripPoint)
                        attGripPoint.X += dX
                        attGripPoint.Y += dY
                    End If
                End If
            Next
        Else
            If TypeOf GripPoint.Tag Is ISHGAttribute Then
                Dim attr As ISHGAttribute = DirectCast(GripPoint.Tag, ISHGAttribute)
                ' An attribute grip writes its position back as an offset from the insertion
                ' point.
                attr.X = Point.X - X
                attr.Y = Point.Y - Y
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rotate delta as an additive Change in Rotation-angle.
    ''' </summary>
    ''' <param name="radDegree">The rad degree.</param>
    Public Overrides Sub RotateDelta(radDegree As Double)
        ' The first call of a gesture captures each text's position. Later calls rotate from that
        ' captured point, so pRotateDelta is replaced rather than added and repeated calls do not
        ' compound.
        If Not pInRotate Then
            pInRotate = True

            For Each textElement As ISHGSingleText In TextElements
                textElement.OrgBasePoint = New TORTERIOPoint(textElement.X, textElement.Y)
            Next
        End If

        pRotateDelta = radDegree
        Matrix = Nothing

        ' Only this instance's attributes are turned here; the definition's texts are shared by
        ' every instance of the block.
        For Each textElement As ISHGSingleText In Attributes
            ' Rotation is about (0,0), the origin the text positions are measured from.
            Dim newPara As TORTERIOPoint = Math.Math.RotateVector(New TORTERIOPoint(0, 0), textElement.OrgBasePoint, Math.Math.DegreeToRad(radDegree))
            textElement.X = newPara.X
            textElement.Y = newPara.Y

            ' Each text element is turned by the opposite angle of the instance delta.
            textElement.RotateDelta(-pRotateDelta)
        Next
    End Sub

    ''' <summary>
    ''' Beendet eine Mehrfachselektion.
    ''' </summary>
    ''' <param name="abort">The abort.</param>
    Public Overrides Sub RotateEnd(abort As Boolean)
        ' On abort pRot is left unchanged, and texts are put back at their captured positions
        ' before their own RotateEnd runs.
        If Not abort Then
            pRot += pRotateDelta
        End If

        For Each textElement As ISHGSingleText In TextElements
            If abort Then
                textElement.X = textElement.OrgBasePoint.X
                textElement.Y = textElement.OrgBasePoint.Y
            End If
            textElement.RotateEnd(abort)
        Next

        pRotateDelta = 0
        Matrix = Nothing

        ' Cleared last so the next RotateDelta captures fresh positions.
        pInRotate = False
    End Sub

    ''' <summary>
    ''' Copies this instance.
    ''' </summary>
    ''' <returns>Object.</returns>
    Public Overrides Function Copy() As Object
        Dim newGroupInstance As ISHGGroupInstance = Document.AddGroupInstance(CopyName(Me.Name, 0), BlockName, BasePoint)

        newGroupInstance.ScaleX = ScaleX
        newGroupInstance.ScaleY = ScaleY

        CopyBase(newGroupInstance)

        Return newGroupInstance
    End Function

    ''' <summary>
    ''' Checks whether an ExtendError exists for the block instance in the line.
    ''' </summary>
    ''' <returns>Boolean.</returns>
    Private Function ExtendError() As Boolean
        Dim gDefinition As ISHGGroupDefinition
        Dim ret As Boolean = False

        ' Any exception while reading the definition is swallowed and reported as no error.
        Try
            If Document.GeomGroupDefinitions.ContainsKey(BlockName) Then
                gDefinition = DirectCast(Document.GeomGroupDefinitions(BlockName), BeldeTo.TORTERIOGraphObjects.ISHGGroupDefinition)
                If Not gDefinition.Extents Is Nothing Then
                    If gDefinition.Extents.Length > 1 Then
                        If gDefinition.Extents(0).Z = 10 AndAlso gDefinition.Extents(1).Z = 10 Then 'Is Extend error
                            ret = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Return ret
    End Function
End Class
End Namespace
