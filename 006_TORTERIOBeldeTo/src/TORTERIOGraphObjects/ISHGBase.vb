' Base class for drawable graph objects held in a document. It keeps a point position from its
' base class, a name, layer membership, colour and line settings, parent/child and annotation
' links, and a set of external identifiers; drawing, hit-testing, selection, moving and rotating
' are left to subclasses. Most identifier setters call SetAEInfo, which records a change stamp and
' passes it on to the owning document unless stamping is suspended. The layer and layer manager
' are looked up lazily by name through the document and cached. Persistence uses reflection:
' FillClassTypeInfos builds a per-type cache of fields, and GetObjectDataInternal and
' SetObjectDataInternal read and write values by field name.
Imports System.ComponentModel
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOLayers
Imports TORTERIO.TORTERIOGeometrics
Imports System.Runtime.Serialization
Imports System.Reflection
Imports TORTERIO.TORTERIOCollections

Namespace TORTERIOGraphObjects
    <Serializable()> _
    Public MustInherit Class ISHGBase
        Inherits TORTERIOPoint
        Implements IDisposable, IObjectSyncInfo, IKeyValue, IConvertible

        ''' <summary>
        ''' Stamps creation and change info and increments the shared object counter. A Name of ""
        ''' becomes GObjName, an underscore and a new GUID, so unnamed objects still get distinct
        ''' keys. Name must not be Nothing, because its Length is read.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal GObjName As String)
            MyBase.New()
            SetCreateInfo()
            If Name.Length = 0 Then
                ' Produces, for example, "Line_" followed by a 36-character GUID string when
                ' GObjName is "Line".
                pName = GObjName & "_" & Guid.NewGuid.ToString
            Else
                pName = Name
            End If
            pCount += 1
        End Sub

        ''' <summary>
        ''' Unlike the named constructor, this one does not stamp create info, does not increment
        ''' the counter and leaves the name unset.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Overridable Sub CleanAbort()
        End Sub

        ''' <summary>
        ''' Fields marked NonSerialized are left out by GetClassTypeInfos and are therefore never
        ''' written or restored. The layer is persisted only as pLayerName and is looked up again
        ''' after loading.
        ''' </summary>
        <NonSerialized()> _
        Protected pLayer As TORTERIOLayer
        Protected pLayerName As String
        <NonSerialized()> _
        Protected pLayerCache As TORTERIOLayer = Nothing
        <NonSerialized()> _
        Protected pLayerManagerCache As TORTERIOLayerManager = Nothing
        <NonSerialized()> _
        Protected Friend pDocument As ISHGDocument
        <NonSerialized()> _
        Protected pIsGeomGroupSubElement As Boolean
        Protected pName As String
        Protected pAttachedObjects As Object
        <NonSerialized()> _
        Protected pSelected As Boolean
        Protected pFixedScreen As Boolean
        Protected pScreenPoint As TORTERIOPoint
        Protected pMoveDelta As TORTERIOPoint
        <NonSerialized()> _
        Protected pColor As System.Drawing.Color = Nothing
        Protected pColorInt As Integer
        Protected pAlpha As Short = -1
        Protected pLineWidth As Single = 1
        Protected pLineWidthCAD As Single = 1
        Protected pIsReadonly As Boolean = False
        <NonSerialized()> _
        Protected pParent As ISHGBase
        <NonSerialized()> _
        Protected pChilds As TORTERIOHashArrayList
        <NonSerialized()> _
        Protected pAnnotations As TORTERIOHashArrayList
        Protected pRKVId As String
        Protected pHID As String
        Protected pAcadHandle As String
        Protected pAcadBlockHandle As String
        Protected pUseAcadInstColor As Boolean
        Protected pLayerPlotable As Boolean = True
        Protected pConfigID As String
        Protected pGewerkID As String
        Protected pAcadLayer As String
        Protected pBlockName As String
        Protected pAcadElementColorInt As String
        Protected pAcadXRefPath As String
        <NonSerialized()> _
        Protected pMarkupElementId As String
        <NonSerialized()> _
        Protected pUpdateProcedure As Object

        ''' <summary>
        ''' Shared across all instances. It counts objects built with the named constructor and can
        ''' be overwritten through SetCount.
        ''' </summary>
        Private Shared pCount As Long
        Private Shared pBoundsOffset As Integer = 3

        ''' <summary>
        ''' Nothing or an identity matrix means no transform; see ApplyMatrix.
        ''' </summary>
        Protected pMatrix As Matrix3

        ''' <summary>
        ''' Rendering, hit-testing, bounds, selection, child management and the delta/end pairs for
        ''' interactive move and rotate are all supplied by each subclass.
        ''' </summary>
        MustOverride Sub Draw(ByVal g As System.Drawing.Graphics)

        MustOverride Function PointOnObject(ByVal Point As TORTERIOPoint) As Integer

        MustOverride Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean

        MustOverride Function AreaIntersects(ByVal area() As TORTERIOPoint) As Boolean

        MustOverride Function GetBounds() As System.Drawing.RectangleF

        MustOverride Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)

        MustOverride Sub DeselectMe()

        MustOverride Sub AddChild(ByVal Child As ISHGBase)

        MustOverride Sub RemoveChild(ByVal Child As ISHGBase)

        MustOverride Sub UpdateChilds()

        MustOverride Sub MoveDelta(ByVal Point As TORTERIOPoint)

        MustOverride Sub MoveEnd()

        MustOverride Sub RotateDelta(ByVal degree As Double)

        MustOverride Sub RotateEnd(ByVal abort As Boolean)

        MustOverride Function Copy() As Object

        <Browsable(False)>
        Public MustOverride ReadOnly Property GraphObjectType As GraphObjectType

        <NonSerialized()> _
        Public Shared SerializedGObjs As New Hashtable()

        Public Shared Property DotSaveGDoc As Boolean = False
        Public Shared Property DontSaveGraphNode As Boolean = False

        ''' <summary>
        ''' When a document is attached, suspension is read from and written to the document, so one
        ''' SuspendAE affects every object of that document. A detached object uses its own
        ''' pAESuspended flag, which is ignored once a document is set.
        ''' </summary>
        Friend Property _AESuspended As Boolean
            Get
                If pDocument Is Nothing Then
                    Return pAESuspended
                Else
                    Return Document._AESuspended
                End If
            End Get
            Set(value As Boolean)
                If pDocument Is Nothing Then
                    pAESuspended = value
                Else
                    Document._AESuspended = value
                End If
            End Set
        End Property

        <DisplayName("Fixiert am Bildschirm"), Category("Objektinfo"), TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))> _
        Public Overridable Property FixedScreen() As Boolean
            Get
                Return pFixedScreen
            End Get
            Set(ByVal value As Boolean)
                ' Turning the flag on stores the current world position, transformed to screen
                ' coordinates, in pScreenPoint. Turning it off converts pScreenPoint back and
                ' writes it into X, Y and Z. Without a document, only the flag changes.
                If value Then
                    If pDocument IsNot Nothing Then
                        pScreenPoint = TORTERIOPoint.FromPointF(pDocument.TransformPoint(TORTERIOPoint.FromPointF(MyBase.ToPointF)))
                    End If
                ElseIf pDocument IsNot Nothing AndAlso pScreenPoint IsNot Nothing Then
                    Dim pt As TORTERIOPoint = pDocument.TransformPointCAD(pScreenPoint.ToPointF)
                    X = pt.X
                    Y = pt.Y
                    Z = pt.Z
                End If
                pFixedScreen = value
                ' Deselects in every case, so a selected object loses its selection whenever this
                ' property is assigned.
                Me.DeselectMe()
            End Set
        End Property

        ''' <summary>
        ''' Sets the flag without capturing a screen point, so any earlier pScreenPoint is kept as
        ''' it is.
        ''' </summary>
        Sub SetFixedScreenWithoutCoordTransform()
            pFixedScreen = True
        End Sub

        <Browsable(False)>
        Public Property IsReadonly() As Boolean
            Get
                Return pIsReadonly
            End Get
            Set(ByVal value As Boolean)
                pIsReadonly = value
            End Set
        End Property

        <Browsable(False)>
        Public ReadOnly Property Layer() As TORTERIOLayer
            Get
                ' The cache is valid only while its name matches pLayerName. Changing LayerName
                ' therefore forces a fresh lookup on the next call.
                If pLayerCache IsNot Nothing AndAlso pLayerCache.Name = pLayerName Then
                    Return pLayerCache
                End If
                If pLayerName IsNot Nothing Then
                    If pDocument IsNot Nothing Then
                        If pDocument.LayerManager IsNot Nothing Then
                            If pDocument.LayerManager.AllLayers IsNot Nothing Then
                                pLayerManagerCache = pDocument.LayerManager
                                ' The lookup may return Nothing; that result is cached too, but it
                                ' fails the name check next time, so the lookup is retried.
                                pLayerCache = pDocument.LayerManager.AllLayers(pLayerName)
                                Return pLayerCache
                            End If
                        End If
                    End If
                End If
                Return Nothing
            End Get
        End Property

        <Browsable(False)>
        Protected ReadOnly Property LayerManager() As TORTERIOLayerManager
            Get
                If pLayerManagerCache IsNot Nothing Then
                    Return pLayerManagerCache
                End If
                If pDocument IsNot Nothing Then
                    Return pDocument.LayerManager
                Else
                    Return Nothing
                End If
            End Get
        End Property

        <Browsable(False)>
        Public Overridable Property Document() As ISHGDocument
            Get
                Return pDocument
            End Get
            Set(ByVal value As ISHGDocument)
                pDocument = value
            End Set
        End Property

        Protected Friend Property IsGeomGroupSubElement() As Boolean
            Get
                Return pIsGeomGroupSubElement
            End Get
            Set(ByVal value As Boolean)
                pIsGeomGroupSubElement = value
            End Set
        End Property

        <[ReadOnly](True), DisplayName("RKV ID"), Category("RKV Informationen")> _
        Public Property RKVId() As String
            Get
                ' Nothing is replaced with "" and stored, so callers never receive Nothing from
                ' this getter.
                If pRKVId Is Nothing Then
                    pRKVId = ""
                End If
                Return pRKVId
            End Get
            Set(ByVal value As String)
                pRKVId = value
                SetAEInfo()
            End Set
        End Property
        <DisplayName("Hierachischer Schlüssel"), Category("RKV Informationen")> _
        Public Property HID() As String
            Get
                Return pHID
            End Get
            Set(ByVal value As String)
                pHID = value
                SetAEInfo()
            End Set
        End Property
        <[ReadOnly](True), DisplayName("ACAD Handle"), Category("ACAD Informationen")> _
        Public Property AcadHandle() As String
            Get
                Return pAcadHandle
            End Get
            Set(ByVal value As String)
                pAcadHandle = value
                SetAEInfo()
            End Set
        End Property
        <[ReadOnly](True), DisplayName("ACAD Blockhandle"), Category("ACAD Informationen")> _
        Public Property AcadBlockHandle() As String
            Get
                Return pAcadBlockHandle
            End Get
            Set(ByVal value As String)
                pAcadBlockHandle = value
                SetAEInfo()
            End Set
        End Property
        <[ReadOnly](True), DisplayName("ACAD Layer"), Category("ACAD Informationen")> _
        Public Property AcadLayer() As String
            Get
                Return pAcadLayer
            End Get
            Set(ByVal value As String)
                pAcadLayer = value
                SetAEInfo()
            End Set
        End Property
        <[ReadOnly](True), DisplayName("ACAD Element Farbe"), Category("ACAD Informationen")> _
        Public ReadOnly Property AcadElementColor() As System.Drawing.Color
            Get
                ' VB string comparison treats Nothing as equal to "", so an unset value also gives
                ' Color.Empty. Any other value must parse as an integer for CInt to succeed.
                If pAcadElementColorInt <> String.Empty Then
                    Return System.Drawing.Color.FromArgb(CInt(pAcadElementColorInt))
                Else
                    Return Drawing.Color.Empty
                End If
            End Get
        End Property
        <Browsable(False)>
        Public Property AcadElementColorInt() As String
            Get
                Return pAcadElementColorInt
            End Get
            Set(ByVal value As String)
                pAcadElementColorInt = value
                SetAEInfo()
            End Set
        End Property
        <[ReadOnly](True), DisplayName("ACAD XRef Pfad"), Category("ACAD XRef Informationen")> _
        Public Property AcadXRefPath() As String
            Get
                Return pAcadXRefPath
            End Get
            Set(ByVal value As String)
                pAcadXRefPath = value
            End Set
        End Property

        <[ReadOnly](True), DisplayName("ACAD XRef Element"), Category("ACAD XRef Informationen")> _
        Public ReadOnly Property IsXRefElement() As Boolean
            Get
                ' True only for a non-empty path; Nothing counts as empty here.
                Return pAcadXRefPath <> String.Empty
            End Get
        End Property
        <[ReadOnly](True), DisplayName("ACAD XRef Zeichnungsname"), Category("ACAD XRef Informationen")> _
        Public ReadOnly Property AcadXRefDrawingName() As String
            Get
                If IsXRefElement Then
                    ' For a path such as "C:\plans\floor1.dwg" this returns "floor1".
                    Return System.IO.Path.GetFileNameWithoutExtension(pAcadXRefPath)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public Property MarkupElementId() As String
            Get
                Return pMarkupElementId
            End Get
            Set(ByVal value As String)
                pMarkupElementId = value
            End Set
        End Property

        <[ReadOnly](True), DisplayName("Config ID"), Category("RKV Informationen")> _
        Public Property ConfigId() As Integer
            Get
                ' Both IDs are stored as strings and converted to and from Integer on each access.
                Return CInt(pConfigID)
            End Get
            Set(ByVal value As Integer)
                pConfigID = CStr(value)
                SetAEInfo()
            End Set
        End Property
        <[ReadOnly](True), DisplayName("Gewerk ID"), Category("RKV Informationen")> _
        Public Property GewerkID() As Integer
            Get
                Return CInt(pGewerkID)
            End Get
            Set(ByVal value As Integer)
                pGewerkID = CStr(value)
                SetAEInfo()
            End Set
        End Property
        <[ReadOnly](True), DisplayName("Blockname"), Category("ACAD Informationen")> _
        Public Property BlockName() As String
            Get
                Return pBlockName
            End Get
            Set(ByVal value As String)
                pBlockName = value
            End Set
        End Property
        <Browsable(False)>
        Public Property UpdateProcedure As Object
            Get
                Return pUpdateProcedure
            End Get
            Set(ByVal value As Object)
                pUpdateProcedure = value
            End Set
        End Property

        <Browsable(False)>
        Public Property AttachedObjects() As Object
            Get
                Return pAttachedObjects
            End Get
            Set(ByVal value As Object)
                ' Stamps the change before the value is stored; the order does not affect the
                ' result.
                SetAEInfo()
                pAttachedObjects = value
            End Set
        End Property

        <Browsable(False)>
        Public Property Parent() As ISHGBase
            Get
                Return pParent
            End Get
            Set(ByVal value As ISHGBase)
                ' Detaches from the old parent through its RemoveChild before attaching to the new
                ' one. Assigning the same parent again removes the child and adds it back.
                ' Assigning Nothing only detaches and does not stamp a change.
                If pParent IsNot Nothing Then
                    pParent.RemoveChild(Me)
                    pParent = Nothing
                End If
                If value IsNot Nothing Then
                    pParent = value
                    pParent.AddChild(Me)
                    SetAEInfo()
                End If
            End Set
        End Property
        <Browsable(False)>
        Public Property Annotations() As TORTERIOHashArrayList
            Get
                Return pAnnotations
            End Get
            Set(ByVal value As TORTERIOHashArrayList)
                SetAEInfo()
                pAnnotations = value
            End Set
        End Property
        <Browsable(False)>
        Public ReadOnly Property Selected() As Boolean
            Get
                Return pSelected
            End Get
        End Property

        <DisplayName("Elementname"), Category("Objektinfo")> _
        Public Property Name() As String Implements IKeyValue.Name
            Get
                Return pName
            End Get
            Set(ByVal value As String)
                pName = value
            End Set
        End Property

        <DisplayName("Ebene"), Category("Objektinfo")> _
        Public Property LayerName() As String
            Get
                ' Prefers the resolved layer's name and falls back to the stored name when no
                ' layer can be resolved.
                If Layer IsNot Nothing Then
                    Return Layer.Name
                Else
                    Return pLayerName
                End If
            End Get
            Set(ByVal value As String)
                ' When pLayer is Nothing, any assigned value counts as a change.
                Dim set_layer As Boolean = False
                If pLayer IsNot Nothing Then
                    If value <> pLayer.Name Then set_layer = True
                Else
                    If pLayer Is Nothing Then set_layer = True
                End If

                If pDocument IsNot Nothing Then
                    If set_layer Then
                        Dim l As TORTERIOLayer

                        ' The object is removed from its old layer only when both the old and the
                        ' new name are set.
                        If Not pLayerName Is Nothing And Not value Is Nothing Then
                            l = pDocument.LayerManager.AllLayers(pLayerName)
                            If Not l Is Nothing Then
                                l.RemoveGraphObj(Me)
                            End If
                        End If

                        If Not value Is Nothing Then
                            l = pDocument.LayerManager.AllLayers(value)
                            If Not l Is Nothing Then
                                l.AddGraphObj(Me)
                            End If
                            ' With a document attached, Nothing is never stored, so assigning
                            ' Nothing leaves the old name in place. Without a document, the value
                            ' is stored as given, including Nothing.
                            pLayerName = value
                        End If
                    End If
                Else
                    If set_layer Then pLayerName = value
                End If
            End Set
        End Property

        <Browsable(False)>
        Public Property Alpha() As Short
            Get
                Return pAlpha
            End Get
            Set(ByVal value As Short)
                pAlpha = value
            End Set
        End Property

        <Browsable(False)>
        Public Property Color() As System.Drawing.Color
            Get
                ' Built from the integer form. For example, setting Color to Color.Red stores
                ' -65536 (&HFFFF0000), which this getter turns back into opaque red.
                Return System.Drawing.Color.FromArgb(pColorInt)
            End Get
            Set(ByVal value As System.Drawing.Color)
                pColor = value
                pColorInt = value.ToArgb()
            End Set
        End Property

        <Browsable(False)>
        Public Property ColorInt() As Integer
            Get
                Return pColorInt
            End Get
            Set(ByVal value As Integer)
                pColorInt = value
            End Set
        End Property

        <Browsable(False)>
        Public Property LineWidth As Single
            Get
                Return pLineWidth
            End Get
            Set(ByVal value As Single)
                pLineWidth = value
            End Set
        End Property
        <Browsable(False)>
        Public Property LineWidthCAD As Single
            Get
                Return pLineWidthCAD
            End Get
            Set(ByVal value As Single)
                pLineWidthCAD = value
            End Set
        End Property

        <DisplayName("Matrix"), Category("")>
        Public Overridable Property Matrix As Matrix3
            Get
                Return pMatrix
            End Get
            Set(ByVal value As Matrix3)
                pMatrix = value
            End Set
        End Property

        <DisplayName("Farbe von Block übernehmen"), Category("RKV Informationen")> _
        Public Property UseAcadInstColor() As Boolean
            Get
                Return pUseAcadInstColor
            End Get
            Set(ByVal value As Boolean)
                pUseAcadInstColor = value
                SetAEInfo()
            End Set
        End Property

        <DisplayName("Layer druckbar"), Category("RKV Informationen")> _
        Public Property LayerPlotable() As Boolean
            Get
                Return pLayerPlotable
            End Get
            Set(ByVal value As Boolean)
                pLayerPlotable = value
                SetAEInfo()
            End Set
        End Property

        <Browsable(False)>
        Public Overridable ReadOnly Property ShowGripPoints() As Object
            Get
                ' A missing layer counts the same as a locked one, so grip points appear only when
                ' the document is in edit mode, edit mode is not disabled, the object is writable
                ' and its layer exists and is unlocked. The result is a Boolean returned as
                ' Object.
                Dim readonly_layer As Boolean = IsReadonly Or (Layer Is Nothing OrElse Layer.Locked)
                Dim graphEditMode As Boolean = (Document IsNot Nothing AndAlso Document.GraphEditmode)
                Dim graphEditModeDisabled As Boolean = (Document IsNot Nothing AndAlso Document.GraphEditmodeDisabled)

                Return graphEditMode And Not readonly_layer And Not graphEditModeDisabled
            End Get
        End Property

        ''' <summary>
        ''' Uses the name as the key, so names are expected to be unique within the document's
        ''' GraphObjects.
        ''' </summary>
        Public Function GetKey() As Object Implements IKeyValue.GetKey
            Return pName
        End Function

        ''' <summary>
        ''' Clears both lookup caches so that the next Layer or LayerManager access resolves them
        ''' again through the document.
        ''' </summary>
        Public Sub ResetCache()
            pLayerCache = Nothing
            pLayerManagerCache = Nothing
        End Sub

        Protected Overridable Function ApplyMatrix(ByVal points() As TORTERIOPoint) As TORTERIOPoint()
            ' Returns the same array, untouched, when there is no matrix or the matrix is the
            ' identity.
            If Matrix IsNot Nothing AndAlso Not Matrix.IsIdentity() Then
                Return Matrix.ConvertPoints(points)
            Else
                Return points
            End If
        End Function

        ''' <summary>
        ''' Finds a free name by recursion. Suppose "Wall" is taken: the call tries "Wall_Kopie"
        ''' with copyCount 1. If that is also taken, it tries "Wall_Kopie_1" with copyCount 2. If
        ''' that is taken too, the text after the last underscore is cut off and "Wall_Kopie_2" is
        ''' tried, and so on. Without a document the base name is returned unchanged.
        ''' </summary>
        Protected Friend Function CopyName(ByVal baseName As String, Optional ByVal copyCount As Integer = 0) As String
            Dim newName As String = baseName
            If Document IsNot Nothing Then
                If Document.GraphObjects.ContainsKey(baseName) Then
                    If copyCount = 0 Then
                        newName &= "_Kopie"
                    Else
                        If copyCount > 1 Then newName = newName.Substring(0, newName.LastIndexOf("_"))
                        newName = newName & "_" & CStr(copyCount)
                    End If
                    newName = CopyName(newName, copyCount + 1)
                End If
            End If
            Return newName
        End Function

        ''' <summary>
        ''' Copies the shared base state onto a new instance. Document is set before LayerName, so
        ''' the setter can register the copy with the layer in that document's layer manager.
        ''' Parent, Annotations and Matrix are assigned by reference, not duplicated. The name is
        ''' copied exactly; callers can use CopyName to get a free one.
        ''' </summary>
        Protected Sub CopyBase(ByRef element As ISHGBase)
            If element IsNot Nothing Then
                ' Document is still unset on the copy at this point, so the FixedScreen setter
                ' only sets the flag and deselects.
                element.FixedScreen = FixedScreen
                element.IsReadonly = IsReadonly
                element.Document = Document
                element.IsGeomGroupSubElement = IsGeomGroupSubElement
                element.RKVId = RKVId
                element.HID = HID
                element.AcadHandle = AcadHandle
                element.AcadBlockHandle = AcadBlockHandle
                element.AcadLayer = AcadLayer
                element.pAcadElementColorInt = pAcadElementColorInt
                element.AcadElementColorInt = AcadElementColorInt
                element.AcadXRefPath = AcadXRefPath
                element.ConfigId = ConfigId
                element.GewerkID = GewerkID
                element.BlockName = BlockName
                element.UpdateProcedure = UpdateProcedure
                ' DirectCast requires the attached object to implement ICopyAble; any other type
                ' throws InvalidCastException.
                If pAttachedObjects IsNot Nothing Then element.AttachedObjects = DirectCast(pAttachedObjects, ICopyAble).Copy()
                ' Adds the copy as a child of the same parent through AddChild.
                element.Parent = Parent
                element.Annotations = Annotations
                element.Name = Name
                element.LayerName = LayerName
                element.Alpha = Alpha
                element.Color = Color
                element.ColorInt = ColorInt
                element.LineWidth = LineWidth
                element.LineWidthCAD = LineWidthCAD
                element.Matrix = Matrix
                element.UseAcadInstColor = UseAcadInstColor
            End If
        End Sub

        <Browsable(False)>
        Public ReadOnly Property ObjCount() As Long
            Get
                ' Returns the shared counter, not a per-object value.
                Return pCount
            End Get
        End Property

        <Browsable(False)>
        Public Shared ReadOnly Property Count() As Long
            Get
                Return pCount
            End Get
        End Property

        ''' <summary>
        ''' Overwrites the shared counter, for example to carry it on from a loaded document.
        ''' </summary>
        Public Shared Sub SetCount(ByVal Number As Long)
            pCount = Number
        End Sub

        ''' <summary>
        ''' The backing fields of these auto-properties are private to this class; GetClassTypeInfos
        ''' adds them explicitly so that subclasses persist them.
        ''' </summary>
        Public Property AEComment As String Implements IObjectSyncInfo.AEComment

        Public Property AEComputer As String Implements IObjectSyncInfo.AEComputer

        Public Property AEDateTime As String Implements IObjectSyncInfo.AEDateTime

        Public Property AEUser As String Implements IObjectSyncInfo.AEUser

        Public Property CreateComputer As String Implements IObjectSyncInfo.CreateComputer

        Public Property CreateDateTime As String Implements IObjectSyncInfo.CreateDateTime

        Public Property CreateUser As String Implements IObjectSyncInfo.CreateUser

        <NonSerialized()> Protected pAESuspended As Boolean = False

        Public Sub SetAEInfo() Implements IObjectSyncInfo.SetAEInfo
            ' While suspended, neither this object nor the document is stamped.
            If _AESuspended Then Return
            ' The timestamp is a 14-digit string of year, month, day, hour, minute and second.
            ' Because of its fixed width it sorts correctly as text.
            _AEDateTime = Format(Now, "yyyyMMddHHmmss")
            _AEUser = My.User.Name
            _AEComputer = My.Computer.Name

            If Document IsNot Nothing Then
                Document.SetAEInfo()
            End If
        End Sub

        ''' <summary>
        ''' Called from the named constructor, where no document is attached yet, so the stamp goes
        ''' through this object's own suspension flag, which starts as False.
        ''' </summary>
        Public Sub SetCreateInfo() Implements IObjectSyncInfo.SetCreateInfo
            _CreateDateTime = Format(Now, "yyyyMMddHHmmss")
            _CreateUser = My.User.Name
            _CreateComputer = My.Computer.Name
            SetAEInfo()
        End Sub

        Public Sub SetAEComment(ByVal Comment As String) Implements IObjectSyncInfo.SetAEComment
            _AEComment = Comment
        End Sub

        Public Sub ResumeAE() Implements IObjectSyncInfo.ResumeAE
            _AESuspended = False
        End Sub

        Public Sub SuspendAE() Implements IObjectSyncInfo.SuspendAE
            _AESuspended = True
        End Sub

        Public Function GetTypeCode() As TypeCode Implements System.IConvertible.GetTypeCode
        End Function

        Public Function ToBoolean(provider As System.IFormatProvider) As Boolean Implements System.IConvertible.ToBoolean
        End Function

        Public Function ToByte(provider As System.IFormatProvider) As Byte Implements System.IConvertible.ToByte
        End Function

        Public Function ToChar(provider As System.IFormatProvider) As Char Implements System.IConvertible.ToChar
        End Function

        Public Function ToDateTime(provider As System.IFormatProvider) As Date Implements System.IConvertible.ToDateTime
        End Function

        Public Function ToDecimal(provider As System.IFormatProvider) As Decimal Implements System.IConvertible.ToDecimal
        End Function

        Public Function ToDouble(provider As System.IFormatProvider) As Double Implements System.IConvertible.ToDouble
        End Function

        Public Function ToInt16(provider As System.IFormatProvider) As Short Implements System.IConvertible.ToInt16
        End Function

        Public Function ToInt32(provider As System.IFormatProvider) As Integer Implements System.IConvertible.ToInt32
        End Function

        Public Function ToInt64(provider As System.IFormatProvider) As Long Implements System.IConvertible.ToInt64
        End Function

        Private Function ToSByte(provider As System.IFormatProvider) As SByte Implements IConvertible.ToSByte
        End Function

        Public Function ToSingle(provider As System.IFormatProvider) As Single Implements System.IConvertible.ToSingle
        End Function

        Public Overloads Function ToString(provider As System.IFormatProvider) As String Implements System.IConvertible.ToString
            Return ""
        End Function

        Public Function ToType(conversionType As System.Type, provider As System.IFormatProvider) As Object Implements System.IConvertible.ToType
            ' Compares simple type names only, checking the runtime type and its direct base type.
            ' A match returns this same instance and anything else returns Nothing.
            If Me.GetType.Name = conversionType.Name OrElse Me.GetType.BaseType.Name = conversionType.Name Then Return Me
            Return Nothing
        End Function

        Private Function ToUInt16(provider As System.IFormatProvider) As UShort Implements System.IConvertible.ToUInt16
        End Function

        Private Function ToUInt32(provider As System.IFormatProvider) As UInteger Implements System.IConvertible.ToUInt32
        End Function

        Private Function ToUInt64(provider As System.IFormatProvider) As ULong Implements System.IConvertible.ToUInt64
        End Function

        Protected Overridable Sub GetObjectDataInternal(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            GetObjectDataInternal(info, context, Nothing)
        End Sub

        ''' <summary>
        ''' Writes each persistable instance field under its own name. When DontSaveGraphNode is
        ''' set, pAttachedObjects is skipped. If a delegate is passed, it replaces the default
        ''' AddValue for each field.
        ''' </summary>
        Protected Overridable Sub GetObjectDataInternal(ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal customAddDelegate As CustomGetObjectDataInternal)
            'min fields must be serializable for data exchange...
            FillClassTypeInfos()

            ' m_TypeFieldInfo depends on the dictionary that FillClassTypeInfos creates, so that
            ' call must come first.
            For Each field As FieldInfo In m_TypeFieldInfo.Values
                Dim useInfo As Boolean = True
                If DontSaveGraphNode AndAlso field.Name = "pAttachedObjects" Then
                    useInfo = False
                End If
                If useInfo Then
                    If customAddDelegate Is Nothing Then
                        info.AddValue(field.Name, field.GetValue(Me))
                    Else
                        customAddDelegate.Invoke(field, info, context)
                    End If
                End If
            Next
        End Sub

        Public Delegate Sub CustomGetObjectDataInternal(ByVal fieldinfo As FieldInfo, ByVal info As SerializationInfo, ByVal context As StreamingContext)

        Protected Overridable Sub SetObjectDataInternal(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            SetObjectDataInternal(info, context, Nothing)
        End Sub

        ''' <summary>
        ''' Reads every entry whose name matches a known field and ignores the rest, so extra or
        ''' renamed entries in stored data are skipped without error.
        ''' </summary>
        Protected Overridable Sub SetObjectDataInternal(ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal customAddDelegate As CustomSetObjectDataInternal)
            'min fields must be serializable for data exchange...
            FillClassTypeInfos()

            For Each entry As SerializationEntry In info
                If m_TypeFieldInfo.ContainsKey(entry.Name) Then
                    Dim field As FieldInfo = m_TypeFieldInfo(entry.Name)
                    If customAddDelegate Is Nothing Then
                        ' When the simple type names match, the stored value is assigned directly.
                        ' Otherwise SerializationInfo.GetValue converts the entry to the field's
                        ' type, and it throws if no conversion exists.
                        If entry.ObjectType.Name = field.FieldType.Name Then
                            field.SetValue(Me, entry.Value)
                        Else
                            Dim v As Object = info.GetValue(entry.Name, field.FieldType)
                            field.SetValue(Me, v)
                        End If
                    Else
                        customAddDelegate.Invoke(field, info, entry, context)
                    End If
                End If
            Next
        End Sub
        Public Delegate Sub CustomSetObjectDataInternal(ByVal fieldinfo As FieldInfo, ByVal info As SerializationInfo, ByVal entry As SerializationEntry, ByVal context As StreamingContext)

        ''' <summary>
        ''' Builds and caches the field map on first use for each runtime type. The shared
        ''' dictionary must already exist.
        ''' </summary>
        Protected ReadOnly Property m_TypeFieldInfo As Dictionary(Of String, FieldInfo)
            Get
                Dim objType As Type = Me.GetType
                If m_TypeFieldInfoDict.ContainsKey(objType) = False Then
                    m_TypeFieldInfoDict.Add(objType, Me.GetClassTypeInfos)
                End If
                Return m_TypeFieldInfoDict(objType)
            End Get
        End Property

        ''' <summary>
        ''' Shared by all subclasses and keyed by runtime type, so reflection runs once per type.
        ''' </summary>
        <NonSerialized()> _
        Protected Shared [m_TypeFieldInfoDict] As Dictionary(Of Type, Dictionary(Of String, FieldInfo))

        Protected Overridable Sub FillClassTypeInfos()
            If [m_TypeFieldInfoDict] Is Nothing Then
                [m_TypeFieldInfoDict] = New Dictionary(Of Type, Dictionary(Of String, FieldInfo))
            End If

            Dim objType As Type = Me.GetType
            If [m_TypeFieldInfoDict].ContainsKey(objType) = False Then
                [m_TypeFieldInfoDict].Add(objType, Me.GetClassTypeInfos)
            End If
        End Sub

        Public Overridable Function GetClassTypeInfos() As Dictionary(Of String, FieldInfo)
            Return GetClassTypeInfos(Me.GetType)
        End Function

        Public Shared Function GetClassTypeInfos(ByVal type As Type) As Dictionary(Of String, FieldInfo)
            ' For a subclass type, GetFields returns public and protected fields inherited from
            ' base classes, but private fields only from the type itself. ISHGBase's private
            ' fields (the create and change stamps) are therefore added from ISHGBase itself.
            Dim fieldInfos() As FieldInfo = type.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            ' Field names must be unique across the type and these added private fields, because
            ' Dictionary.Add throws on a repeated key.
            If type.IsSubclassOf(GetType(ISHGBase)) Then fieldInfos = fieldInfos.Concat(GetType(ISHGBase).GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly).Where(Function(f) f.IsPrivate)).ToArray()
            Dim fieldDict As New Dictionary(Of String, FieldInfo)
            For j As Integer = 0 To fieldInfos.Length - 1
                ' Static fields and NonSerialized fields are excluded, which is why every
                ' NonSerialized field above is never persisted.
                If fieldInfos(j).IsNotSerialized = False AndAlso fieldInfos(j).IsStatic = False Then
                    fieldDict.Add(fieldInfos(j).Name, fieldInfos(j))
                End If
            Next
            Return fieldDict
        End Function

        Public Overridable Sub Dispose() Implements System.IDisposable.Dispose
            Try
                ' Removes the object from the layer resolved by name. Any exception raised during
                ' disposal is caught and discarded.
                If Layer IsNot Nothing Then
                    Layer.RemoveGraphObj(Me)
                End If
                Finalize()
            Catch ex As Exception

            End Try

        End Sub

    End Class
End Namespace
