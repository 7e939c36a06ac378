Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports System.Linq
Imports System.Windows.Forms
Imports System.Math
Imports System.Drawing.Drawing2D
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.BeldeTo.TORTERIOBase
Imports TORTERIO.BeldeTo.TORTERIOGraphicTools
Imports TORTERIO.BeldeTo.TORTERIOShapes

Namespace TORTERIOLayers
    <Serializable()> Public Class TORTERIOLayer
        Implements ISerializable
        Implements IDeserializationCallback
        Implements IObjectSyncInfo
        Implements IKeyValue
        Private pColor As Integer
        Private pName As String
        Private pFrozen As Boolean
        Private pAlpha As Byte
        Private pLineWidth As Single
        Private pOutLineFullAlpha As Boolean = True
        Private pLineStyle As DashStyle
        Private pLineCap As DashCap
        ''' <summary>
        ''' define the  Pattern for HatchBrush
        ''' </summary>
        ''' <remarks></remarks>
        Private pHatchStyle As HatchStyle
        Private pHatchSolid As Boolean = True
        Private pParentLayerID As String
        ''' <summary>
        ''' Keys are child layer Names and values are empty strings. NameValueCollection compares
        ''' keys case-insensitively. RemoveSubLayer sets this field to Nothing once it is empty.
        ''' </summary>
        Private pSubLayers As New Collections.Specialized.NameValueCollection
        Private pInheritFromParent As Boolean
        ''' <summary>
        ''' Keys are graphic object Names and values are empty strings. StringDictionary stores keys
        ''' in lower case, so membership checks ignore case.
        ''' </summary>
        Private pGraphObjectsStr As New Collections.Specialized.StringDictionary
        Private pSystemLayer As Boolean = False
        Private pLocked As Boolean = False
        Private pLayerManager As TORTERIOLayerManager
        Private pDrawOrder As Short = 100
        Private pSelectable As Boolean = True
        Private pPrintable As Boolean = True
        Private pRefImages As RefImage()
        <NonSerialized()> Private pRefImagesDic As Dictionary(Of String, Image)
        Private pImportAction As LayerImportActionEnum = LayerImportActionEnum.None
        ''' <summary>
        ''' Shared cache of the serializable instance fields, keyed by field name. It is filled
        ''' once, from the type of the first instance that saves or loads, and is then used for all
        ''' instances.
        ''' </summary>
        <NonSerialized()> Private Shared m_TypeFieldInfo As Dictionary(Of String, Reflection.FieldInfo)
        ''' <summary>
        ''' Not saved. Every constructor, including the one used when loading, assigns a fresh GUID,
        ''' so the value differs after each load and cannot link layers across saves.
        ''' </summary>
        <NonSerialized()> Private pGUID As String
        Private Property LayerGUID() As String
            Get
                Return pGUID
            End Get
            Set(ByVal value As String)
                pGUID = value
            End Set
        End Property
        ''' <summary>
        ''' These drawing objects are built on demand, and the layer owns and disposes them. The
        ''' setters of Color, Alpha, LineWidth and InheritFromParent dispose them, so callers must
        ''' not dispose them or keep them across such a change.
        ''' </summary>
        <NonSerialized()> Private pPenAlpha As Pen
        <NonSerialized()> Private pPenSolid As Pen
        <NonSerialized()> Private pBrushAlpha As SolidBrush
        <NonSerialized()> Private pBrushSolid As SolidBrush

        ''' <summary>
        ''' Disposing and clearing makes the next getter rebuild the object from the current
        ''' settings.
        ''' </summary>
        Private Sub ClearTempPensBrush()
            If pPenAlpha IsNot Nothing Then pPenAlpha.Dispose()
            If pPenSolid IsNot Nothing Then pPenSolid.Dispose()
            If pBrushAlpha IsNot Nothing Then pBrushAlpha.Dispose()
            If pBrushSolid IsNot Nothing Then pBrushSolid.Dispose()
            pPenAlpha = Nothing
            pPenSolid = Nothing
            pBrushAlpha = Nothing
            pBrushSolid = Nothing
        End Sub

        ''' <summary>
        ''' Shared by all layers and, being Shared, not saved with any layer.
        ''' </summary>
        Private Shared pSelectAlpha As Integer = 100
        Public Shared Property SelectAlpha() As Integer
            Get
                Return pSelectAlpha
            End Get
            Set(ByVal Value As Integer)
                pSelectAlpha = Value
            End Set
        End Property

        <NonSerialized()> Public Shared hNot2DeSerialze As New Hashtable

        Public Property InheritFromParent() As Boolean
            Get
                Return pInheritFromParent
            End Get
            Set(ByVal value As Boolean)
                ' The change is stamped on every set, even when the value stays the same.
                SetAEInfo()
                pInheritFromParent = value
                ClearTempPensBrush()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a value whether the layer is selected(highlighted in plan) 
        ''' </summary>
        ''' <value>[true] if selectable; otherwise, [false].</value>
        ''' <remarks></remarks>
        Public Property SelectAble() As Boolean
            Get
                Return pSelectable
            End Get
            Set(ByVal Value As Boolean)
                pSelectable = Value
            End Set
        End Property

        ''' <summary>
        ''' gets or sets the layer color
        ''' </summary>
        ''' <value>a value defining the color of the layer</value>
        ''' <remarks></remarks>
        Public Property Color() As Color
            Get
                ' When inheriting and the parent resolves, the parent's colour is returned and the
                ' stored one is ignored. The setter still writes the stored colour, which shows
                ' once inheriting is turned off.
                If pInheritFromParent = True AndAlso Me.ParentLayer IsNot Nothing Then
                    Return ParentLayer.Color
                Else
                    ' Stored as an ARGB integer, so it saves as a plain number.
                    Return System.Drawing.Color.FromArgb(pColor)
                End If
            End Get
            Set(ByVal Value As Color)
                SetAEInfo()
                pColor = Value.ToArgb
                ' Pens and brushes built with the old colour are dropped.
                ClearTempPensBrush()
            End Set
        End Property
        ''' <summary>
        ''' gets or sets the layer drawing order in regard to other layers / graphic objects. The higher the Integer value , the lower the order 
        ''' </summary>
        ''' <value>an integer value</value>
        ''' <remarks></remarks>
        Public Property DrawOrder() As Short
            Get
                Return Me.pDrawOrder
            End Get
            Set(ByVal Value As Short)
                Me.pDrawOrder = Value
            End Set
        End Property
        ''' <summary>
        ''' gets or sets a value whether the layer is shown
        ''' </summary>
        ''' <value>[true] if  frozen(not visible); otherwise, [false].</value>
        ''' <remarks></remarks>
        Public Property Frozen() As Boolean
            Get
                If pInheritFromParent = True AndAlso Me.ParentLayer IsNot Nothing Then
                    Return Me.ParentLayer.Frozen
                End If
                Return pFrozen
            End Get
            Set(ByVal Value As Boolean)
                ' Only a real change is stamped, unlike in the other setters.
                If Value <> pFrozen Then
                    SetAEInfo()
                    pFrozen = Value
                End If
            End Set
        End Property
        ''' <summary>
        ''' gets or sets a value between 5 and 255 defining the transparency of the layer
        ''' </summary>
        ''' <value>a byte value</value>
        ''' <remarks></remarks>
        Public Property Alpha() As Byte
            Get
                If pInheritFromParent = True AndAlso Me.ParentLayer IsNot Nothing Then
                    Return ParentLayer.Alpha
                End If
                Return pAlpha
            End Get
            Set(ByVal Value As Byte)
                SetAEInfo()
                pAlpha = Value
                ClearTempPensBrush()
            End Set
        End Property
        ''' <summary>
        ''' gets or s a Float value that defines the line width of the graphic object
        ''' </summary>
        ''' <value>a float value</value>
        ''' <remarks></remarks>
        Public Property LineWidth() As Single
            Get
                If pInheritFromParent = True AndAlso Me.ParentLayer IsNot Nothing Then
                    Return ParentLayer.LineWidth
                End If
                Return pLineWidth
            End Get
            Set(ByVal Value As Single)
                ClearTempPensBrush()
                SetAEInfo()
                pLineWidth = Value
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets a value whether the graphical object outline is drawn with full alpha value when selected
        '''  </summary>
        ''' <value> [true] if drawn with full alpha; otherwise, [false]. </value>
        ''' <remarks></remarks>
        Public Property OutLineFullAlpha() As Boolean
            Get
                Return pOutLineFullAlpha
            End Get
            Set(ByVal Value As Boolean)
                pOutLineFullAlpha = Value
            End Set
        End Property
        Public Property SystemLayer() As Boolean
            Get
                Return pSystemLayer
            End Get
            Set(ByVal Value As Boolean)
                SetAEInfo()
                pSystemLayer = Value
            End Set
        End Property
        ''' <summary>
        ''' gets or sets a value whether the layer is locked for editing
        ''' </summary>
        ''' <value>[true] if locked; otherwise, [false].</value>
        ''' <remarks>System Layers can not be locked. the property GraphicObject.Locked will be ignored</remarks>
        Public Property Locked() As Boolean
            Get
                Return pLocked
            End Get
            Set(ByVal Value As Boolean)
                SetAEInfo()
                pLocked = Value
            End Set
        End Property
        ''' <summary>
        ''' gets or sets a value whether the layer is printable 
        ''' </summary>
        ''' <value>[true] if layer is printable; otherwise, [false].</value>
        ''' <remarks>graphical objects in unprintable layers wont be printed although GraphicObject.PrintAble=true</remarks>
        Public Property PrintAble() As Boolean
            Get
                Return pPrintable
            End Get
            Set(ByVal value As Boolean)
                pPrintable = value
            End Set
        End Property

        ''' <summary>
        ''' gets or sets the action to be performed when importing graphical data from an other document
        ''' </summary>
        ''' <value>a <see cref="LayerImportActionEnum">LayerImportActionEnum</see> defining the action</value>
        ''' <remarks></remarks>
        <Browsable(False)>
        Public Property ImportAction() As LayerImportActionEnum
            Get
                Return pImportAction
            End Get
            Set(ByVal value As LayerImportActionEnum)
                pImportAction = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the name of the layer
        ''' </summary>
        ''' <value>a string defining the name of the layer</value>
        ''' <remarks></remarks>
        <[ReadOnly](True)>
        Public Property Name() As String Implements IKeyValue.Name
            Get
                Return pName
            End Get
            Set(ByVal Value As String)
                pName = Value
            End Set
        End Property
        ''' <summary>
        ''' Gets the parent layer if it exist
        ''' </summary>
        ''' <value> parent <see cref="TORTERIOLayer">TORTERIO2DLayer</see> if it exist, otherwise = [nothing]</value>
        ''' <remarks>A layer can be a child of an other layer. That is the property ParentLayer != Nothing</remarks>
        Public ReadOnly Property ParentLayer() As TORTERIOLayer
            Get
                ' pParentLayerID holds the parent's Name, as set by the constructors. Without an
                ' ID or a layer manager there is no parent.
                If pParentLayerID IsNot Nothing AndAlso pParentLayerID.Length <> 0 Then
                    If Me.pLayerManager IsNot Nothing Then
                        Return pLayerManager.AllLayers(pParentLayerID)
                    End If
                End If
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Gets the GUID of the of the parent layer if it exist
        ''' </summary>
        ''' <value> GUID of the parent layer if it exist, otherwise = [nothing]</value>
        ''' <remarks>A layer can be a child of an other layer. That is the property ParentLayer != Nothing. See also Parentlayer</remarks>
        Public ReadOnly Property ParentLayerID() As String
            Get
                Return pParentLayerID
            End Get
        End Property
        ''' <summary>
        ''' gets a string that contains the names of all parent lavers in the order from last to first. The device "__" will be used to separate the layers 
        ''' </summary>
        ''' <value>a string defining a list of names of layers </value>
        ''' <remarks></remarks>
        Public ReadOnly Property ParentLayersStr() As String
            Get
                Dim ActHandle As TORTERIOLayer
                Dim ReverseCol As New Specialized.StringCollection
                Dim ListStr As String = ""

                ' Walks up from the direct parent and collects names nearest first. The reverse
                ' loop then puts the root first. Example: layer C under B under A gives "A__B".
                ' The layer's own name is not included.
                If pParentLayerID IsNot Nothing AndAlso pLayerManager IsNot Nothing Then
                    ActHandle = pLayerManager.AllLayers(pParentLayerID)
                Else
                    ActHandle = Nothing
                End If
                Do While ActHandle IsNot Nothing
                    ReverseCol.Add(ActHandle.Name)
                    ActHandle = ActHandle.ParentLayer
                Loop
                If ReverseCol.Count > 0 Then
                    For i As Integer = ReverseCol.Count - 1 To 0 Step -1
                        ListStr += ReverseCol.Item(i) + "__"
                    Next
                End If
                If ListStr.Length > 0 Then
                    ' Removes the trailing "__" added after the last name.
                    ListStr = ListStr.Substring(0, ListStr.Length - 2)
                End If
                Return ListStr
            End Get
        End Property
        ''' <summary>
        ''' gets all child layers
        ''' </summary>
        ''' <value>a list of GUID of child layers</value>
        ''' <remarks></remarks>
        Public Property SubLayers() As Specialized.NameValueCollection
            Get
                Return pSubLayers
            End Get
            Set(ByVal value As Specialized.NameValueCollection)
                pSubLayers = value
            End Set
        End Property

        ''' <summary>
        ''' gets a value whether the layer contains graphical objects
        ''' </summary>
        ''' <value>[true] if container graphical objects ; otherwise, [false].</value>
        ''' <remarks></remarks>
        Public ReadOnly Property ContainsGraphElements() As Boolean
            Get
                Dim Retval As Boolean = False
                ' Counts only this layer's own objects, not those of child layers.
                If Me.pGraphObjectsStr.Count > 0 Then Retval = True
                Return Retval
            End Get
        End Property
        ''' <summary>
        ''' gets a value whether the layer or its child-layers contains a specific graphic object
        ''' </summary>
        ''' <value>[true] if container the graphic object ; otherwise, [false].</value>
        ''' <remarks>the graphical object must be identified by a unique string ID(GraphicObject.Key) or the name(GraphicObject.Name) </remarks>
        Default Public ReadOnly Property ContainsGraphElement(ByVal Key As String) As Boolean
            Get
                Dim Retval As Boolean = False
                ' Only this layer's own entries are searched, not those of child layers. As the
                ' default property, this is what layer(key) reads.
                If pGraphObjectsStr.Count > 0 Then
                    If pGraphObjectsStr.ContainsKey(Key) Then
                        Retval = True
                    End If
                End If
                Return Retval
            End Get
        End Property
        ''' <summary>
        ''' gets or sets the Manager of the layer.The TORTERIOLayerManager is the  collection of all layers
        ''' </summary>
        ''' <value> a <see cref="TORTERIOLayerManager"> TORTERIOLayerManager </see> object that that represent the Layer Manager of the layer </value>
        ''' <remarks></remarks>
        <Browsable(False)>
        Public Property LayerManager() As TORTERIOLayerManager
            Get
                Return pLayerManager
            End Get
            Set(ByVal Val As TORTERIOLayerManager)
                pLayerManager = Val
            End Set
        End Property

        ''' <summary>
        ''' gets or sets the reference images belonging to this layer
        ''' </summary>
        ''' <value>
        ''' The ref images.
        ''' </value>
        Public Property RefImages As RefImage()
            Get
                Return pRefImages
            End Get
            Set(ByVal Value As RefImage())
                pRefImages = Value
            End Set
        End Property
        ''' <summary>
        ''' gets a non permanent-shared Pen with the layer color and the Line width of the layer.
        ''' </summary>
        ''' <value>a shared <see cref="System.Drawing.Pen">Pen</see> object with the layer color and the Line width of the layer.</value>
        ''' <remarks></remarks>
        Public ReadOnly Property PenAlpha() As System.Drawing.Pen
            Get
                ' Colour follows the parent when inheriting, but the alpha and width are this
                ' layer's stored values, not inherited ones. Color.FromArgb(alpha, colour)
                ' replaces the colour's own alpha.
                If pPenAlpha Is Nothing Then pPenAlpha = New System.Drawing.Pen(Color.FromArgb(pAlpha, Me.Color), Me.pLineWidth)
                Return pPenAlpha
            End Get
        End Property
        ''' <summary>
        ''' gets a non permanent-shared full alphaPen with the layer color and the line width of the layer.  .
        ''' </summary>
        ''' <value>a shared <see cref="System.Drawing.Pen">Pen</see> object with the layer color and the line width of the layer.</value>
        ''' <remarks></remarks>
        Public ReadOnly Property PenSolid() As System.Drawing.Pen
            Get
                ' Same colour at full opacity, 255.
                If pPenSolid Is Nothing Then pPenSolid = New System.Drawing.Pen(Color.FromArgb(255, Me.Color), Me.pLineWidth)
                Return pPenSolid
            End Get
        End Property
        ''' <summary>
        ''' Gets a non permanent-shared SolidBrush with the layer color and the Alpha value of the layer.
        ''' </summary>
        ''' <value>A shared <see cref="System.Drawing.SolidBrush">SolidBrush </see> object with the layer color and the Alpha value of the layer.</value>
        ''' <remarks></remarks>
        Public ReadOnly Property BrushAlpha() As System.Drawing.SolidBrush
            Get
                If pBrushAlpha Is Nothing Then pBrushAlpha = New System.Drawing.SolidBrush(Color.FromArgb(pAlpha, Me.Color))
                Return pBrushAlpha
            End Get
        End Property
        ''' <summary>
        ''' Gets a shared SolidBrush with the layer color and high alpha value of the layer.
        ''' </summary>
        ''' <value>A shared <see cref="System.Drawing.SolidBrush">SolidBrush</see> object with the layer color and high alpha value of the layer.</value>
        ''' <remarks></remarks>
        Public ReadOnly Property BrushSolid() As System.Drawing.SolidBrush
            Get
                Dim BaseAlpha As Byte = pAlpha
                ' Raises alpha by a factor of 4.3, capped at 230. Example: Alpha 40 gives 40 + 132
                ' = 172. Alpha 59 gives 253.7, which becomes 254 on conversion to Byte. Alpha 60
                ' and above give 230.
                If Me.Alpha + (Me.Alpha * 3.3) < 255 Then
                    BaseAlpha = Me.Alpha + (Me.Alpha * 3.3)
                Else
                    BaseAlpha = 255 - 25
                End If
                ' The alpha is computed on each call but only used when the brush is rebuilt after
                ' the cache was cleared.
                If pBrushSolid Is Nothing Then pBrushSolid = New System.Drawing.SolidBrush(Color.FromArgb(BaseAlpha, Me.Color))

                Return pBrushSolid
            End Get
        End Property

        ''' <summary>
        ''' Only assigns a GUID. Name, manager and creation stamps stay unset, and colour and alpha
        ''' stay 0, so the layer is fully transparent until they are set.
        ''' </summary>
        Public Sub New()    ' This constructor is used in generating the collection for Layers
            LayerGUID = Guid.NewGuid.ToString
        End Sub

        Public Sub New(ByVal Name As String, ByVal Parent As TORTERIOLayer, ByVal LayerManager As TORTERIOLayerManager)
            pName = Name
            ' Defaults are black, alpha 128 and no inheriting.
            pColor = Color.Black.ToArgb
            pFrozen = False
            If Parent IsNot Nothing Then
                ' The parent is recorded by Name.
                pParentLayerID = String.Copy(Parent.Name)
            End If
            pInheritFromParent = False
            pAlpha = 128
            pLayerManager = LayerManager
            ' Also stamps change info and, through SetAEInfo, notifies the layer manager if one
            ' was given.
            SetCreateInfo()
            LayerGUID = System.Guid.NewGuid.ToString
        End Sub

        Public Sub New(ByVal Name As String, ByVal Color As System.Drawing.Color, ByVal Parent As TORTERIOLayer, ByVal LayerManager As TORTERIOLayerManager)
            pName = Name
            pColor = Color.ToArgb
            pFrozen = False
            If Parent IsNot Nothing Then
                pParentLayerID = String.Copy(Parent.Name)
            End If
            pInheritFromParent = False
            pAlpha = 128
            pLayerManager = LayerManager
            SetCreateInfo()
            LayerGUID = System.Guid.NewGuid.ToString

        End Sub
        ''' <summary>
        ''' Adds a layer as a child layer
        ''' </summary>
        ''' <param name="Layer">a <see cref="TORTERIOLayer">layer</see></param>
        ''' <remarks></remarks>
        Public Sub AddSubLayer(ByVal Layer As TORTERIOLayer)
            ' Nothing is expected here, because RemoveSubLayer drops the collection when its last
            ' child is removed.
            If pSubLayers Is Nothing Then
                pSubLayers = New Specialized.NameValueCollection
            End If
            ' Adding an existing name keeps a single key, since NameValueCollection.Add appends a
            ' value to the existing entry.
            pSubLayers.Add(String.Copy(Layer.Name), "")
            SetAEInfo()
        End Sub
        ''' <summary>
        ''' removes a layer as a child layer
        ''' </summary>
        ''' <param name="Layer">a <see cref="TORTERIOLayer">layer</see></param>
        ''' <remarks></remarks>
        Public Sub RemoveSubLayer(ByVal Layer As TORTERIOLayer)
            If SubLayers IsNot Nothing Then
                If SubLayers.Item(Layer.Name) IsNot Nothing Then
                    pSubLayers.Remove(Layer.Name)
                End If
                ' An empty collection becomes Nothing, so readers of SubLayers must check for
                ' Nothing.
                If pSubLayers.Count = 0 Then
                    pSubLayers = Nothing
                End If
                SetAEInfo()
            End If
        End Sub
        ''' <summary>
        ''' Adds a graphic object to the layer
        ''' </summary>
        ''' <param name="GObj">the graphic object  <see cref="TORTERIOGraphObjects.ISHGBase">ISHGBase</see></param>
        ''' <remarks></remarks>
        Public Sub AddGraphObj(ByRef GObj As ISHGBase)
            ' Skips duplicates because StringDictionary.Add throws on an existing key. The change
            ' is stamped either way.
            If pGraphObjectsStr.ContainsKey(String.Copy(GObj.Name)) = False Then
                pGraphObjectsStr.Add(String.Copy(GObj.Name), "")
            End If
            SetAEInfo()
        End Sub
        ''' <summary>
        ''' removes the graphic object to the layer
        ''' </summary>
        ''' <param name="GObj">the graphic object  <see cref="TORTERIOGraphObjects.ISHGBase">ISHGBase</see></param>
        ''' <remarks></remarks>
        Public Sub RemoveGraphObj(ByRef GObj As ISHGBase)
            ' StringDictionary.Remove ignores unknown keys. Any exception, such as for a Nothing
            ' name, is swallowed, and the change is still stamped.
            Try
                pGraphObjectsStr.Remove(GObj.Name)
            Catch ex As Exception

            End Try
            SetAEInfo()
        End Sub

        ''' <summary>
        ''' Child layers and the parent's SubLayers refer to this layer by Name. This method changes
        ''' only the layer's own name.
        ''' </summary>
        Public Sub SetNewName(Name As String)
            pName = Name
            SetAEInfo()
        End Sub

        Public Sub SetParentLayer(ByVal Layer As String)
            ' Expects the parent's Name. A Nothing argument makes String.Copy throw. No change is
            ' stamped.
            pParentLayerID = String.Copy(Layer)
        End Sub
        Public Overrides Function ToString() As String
            ' Shows the stored colour and frozen flag, not inherited values.
            Return "Name:" & pName & " Farbe: " & Color.FromArgb(Me.pColor).ToString & " Frozen: " & pFrozen.ToString & " GUID:" & pGUID
        End Function
        Public Shared Sub CopyLayerSetting(ByRef SrcLayer As TORTERIOLayer, ByRef DestLayer As TORTERIOLayer)
            ' Copies through the public setters, so each assignment stamps the destination's
            ' change info. InheritFromParent is copied first. Color, Alpha and Frozen are read
            ' through their getters, so inherited values become the destination's own.
            If SrcLayer IsNot Nothing AndAlso DestLayer IsNot Nothing Then
                DestLayer.InheritFromParent = SrcLayer.InheritFromParent
                DestLayer.Color = SrcLayer.Color
                DestLayer.Alpha = SrcLayer.Alpha
                DestLayer.DrawOrder = SrcLayer.DrawOrder
                DestLayer.Frozen = SrcLayer.Frozen
                DestLayer.OutLineFullAlpha = SrcLayer.OutLineFullAlpha
                DestLayer.SystemLayer = SrcLayer.SystemLayer
                ' Images are copied into new RefImage objects. Without source images the
                ' destination keeps its own.
                If SrcLayer.RefImages IsNot Nothing Then
                    DestLayer.pRefImages = SrcLayer.RefImages.Select(Function(refImage) New RefImage() With {.Image64 = refImage.Image64, .Key = refImage.Key}).ToArray
                End If
            End If
        End Sub
        Public Function Copy() As TORTERIOLayer
            ' The copy gets a new GUID, new creation stamps and the same parent. Member objects
            ' and child layers are not copied.
            Dim h As TORTERIOLayer = New TORTERIOLayer(Me.CopyName(Me.Name), Color, Me.ParentLayer, pLayerManager)
            CopyLayerSetting(Me, h)
            h.LineWidth = Me.LineWidth
            h.PrintAble = Me.PrintAble
            h.SelectAble = Me.SelectAble
            h.Locked = Me.Locked
            Return h
        End Function
        Public Function Copy(ByVal LayerName As String) As TORTERIOLayer
            Dim h As TORTERIOLayer = New TORTERIOLayer(LayerName, Color, Me.ParentLayer, pLayerManager)
            CopyLayerSetting(Me, h)
            h.LineWidth = Me.LineWidth
            h.PrintAble = Me.PrintAble
            h.SelectAble = Me.SelectAble
            h.Locked = Me.Locked
            Return h
        End Function

        ''' <summary>
        ''' Recurses until the name is free in the layer manager. Example, with Wall, Wall_Kopie and
        ''' Wall_Kopie_1 taken: Wall -&gt; Wall_Kopie -&gt; Wall_Kopie_1 -&gt; Wall_Kopie_2. Without
        ''' a layer manager the name is returned unchanged.
        ''' </summary>
        Public Function CopyName(ByVal name As String, Optional count As Integer = 0) As String
            Dim retval As String = name
            If pLayerManager IsNot Nothing Then
                If pLayerManager.AllLayers.ContainsKey(name) Then
                    If count = 0 Then
                        retval += "_Kopie"
                    Else
                        If count > 1 Then
                            ' From the second numbered attempt on, the previous number after the
                            ' last underscore is dropped before the next one is appended.
                            retval = retval.Substring(0, retval.LastIndexOf("_"))
                        End If
                        retval += "_" & count
                    End If
                    retval = CopyName(retval, count + 1)
                End If
            End If
            Return retval

        End Function

        Public Function CopyName() As String
            Return CopyName(Name, 0)
        End Function

        ''' <summary>
        ''' Images are kept twice: as Base64 PNG in pRefImages, which is saved, and as Image objects
        ''' in the unsaved cache. The cache is filled first so that existing names are found. The
        ''' passed image is stored as is and returned by GetImage, so it must stay undisposed while
        ''' the layer holds it.
        ''' </summary>
        Public Sub AddImage(name As String, image As Image)
            If pRefImagesDic Is Nothing Then
                FillRefImageCache()
            End If
            Dim memoryStream As System.IO.MemoryStream = New System.IO.MemoryStream()
            image.Save(memoryStream, Imaging.ImageFormat.Png)
            Dim base64String As String = Convert.ToBase64String(memoryStream.ToArray())

            If pRefImagesDic.ContainsKey(name) Then
                pRefImagesDic(name) = image
                ' Every entry with this key gets the new data.
                For i = 0 To pRefImages.Length - 1
                    If pRefImages(i).Key = name Then
                        pRefImages(i).Image64 = base64String
                    End If
                Next
            Else
                If pRefImages Is Nothing Then
                    ReDim pRefImages(0)
                Else
                    ' Grows the array by one, keeping existing entries.
                    ReDim Preserve pRefImages(pRefImages.Length)
                End If
                pRefImages(pRefImages.Length - 1) = New RefImage
                pRefImages(pRefImages.Length - 1).Key = name
                pRefImages(pRefImages.Length - 1).Image64 = base64String
                pRefImagesDic.Add(name, image)
            End If

        End Sub

        Public Function GetImage(name As String) As Image
            If pRefImagesDic Is Nothing Then FillRefImageCache()
            ' Returns the cached instance shared with other callers, or Nothing for an unknown
            ' name.
            If pRefImagesDic.ContainsKey(name) Then Return pRefImagesDic(name) Else Return Nothing
        End Function

        Public Sub RemoveImage(name As String)
            If pRefImagesDic Is Nothing Then FillRefImageCache()
            If pRefImagesDic.ContainsKey(name) Then
                pRefImagesDic.Remove(name)
            End If
            ' Later entries are shifted down one place to keep their order, then the last slot is
            ' dropped.
            If pRefImages Is Nothing OrElse Not pRefImages.Any(Function(r) r.Key = name) Then Exit Sub
            If pRefImages.Length > 1 Then
                For i = 0 To pRefImages.Length - 1
                    If pRefImages(i).Key = name Then
                        For ii As Integer = i + 1 To pRefImages.Length - 1
                            pRefImages(ii - 1) = pRefImages(ii)
                        Next
                        Exit For
                    End If
                Next
                ReDim Preserve pRefImages(0 To pRefImages.Length - 2)
            Else
                pRefImages = Nothing
            End If

        End Sub

        Private Sub FillRefImageCache()
            ' Rebuilds the cache from the saved Base64 data, which is why the cache is created on
            ' demand after loading. Keys in pRefImages must be unique, or Dictionary.Add throws.
            pRefImagesDic = New Dictionary(Of String, Image)
            If pRefImages IsNot Nothing AndAlso pRefImages.Length > 0 Then
                For i = 0 To pRefImages.Length - 1
                    Dim memoryStream As New System.IO.MemoryStream
                    Dim base64String As String = pRefImages(i).Image64
                    Dim b() As Byte = Convert.FromBase64String(base64String)
                    memoryStream.Write(b, 0, b.Length)
                    memoryStream.Position = 0
                    Dim retval As Image
                    Using streamImage As Image = Image.FromStream(memoryStream)
                        retval = New Bitmap(streamImage)
                    End Using
                    pRefImagesDic.Add(pRefImages(i).Key, retval)
                    memoryStream.Close()
                    memoryStream.Dispose()
                    memoryStream = Nothing
                Next
            End If
        End Sub

#Region "IGraphObjSyncInfo "
        Public Property AEComment As String Implements IObjectSyncInfo.AEComment
        Public Property AEComputer As String Implements IObjectSyncInfo.AEComputer
        Public Property AEDateTime As String Implements IObjectSyncInfo.AEDateTime
        Public Property AEUser As String Implements IObjectSyncInfo.AEUser
        Public Property CreateComputer As String Implements IObjectSyncInfo.CreateComputer
        Public Property CreateDateTime As String Implements IObjectSyncInfo.CreateDateTime
        Public Property CreateUser As String Implements IObjectSyncInfo.CreateUser
        Public Sub SetAEInfo() Implements IObjectSyncInfo.SetAEInfo
            ' While suspended, neither this layer's stamp nor the layer manager's is updated.
            If Me._AESuspended = False Then
                AEDateTime = Format(Now(), "yyyyMMddHHmmss")
                AEUser = My.User.Name
                AEComputer = My.Computer.Name
                If pLayerManager IsNot Nothing Then
                    ' Passes the change on to the layer manager.
                    pLayerManager.SetAEInfo()
                End If
            End If

        End Sub
        Public Sub SetCreateInfo() Implements IObjectSyncInfo.SetCreateInfo
            ' Also stamps change info through SetAEInfo.
            CreateDateTime = Format(Now(), "yyyyMMddHHmmss")
            CreateUser = My.User.Name
            CreateComputer = My.Computer.Name
            SetAEInfo()
        End Sub

        Public Sub SetAEComment(Comment As String) Implements IObjectSyncInfo.SetAEComment
            AEComment = Comment
        End Sub
        ''' <summary>
        ''' This flag and the backing fields of the properties above are instance fields without
        ''' NonSerialized, so they are saved and restored. A layer saved while suspended loads
        ''' suspended.
        ''' </summary>
        Private _AESuspended As Boolean = False

        Public Sub ResumeAE() Implements IObjectSyncInfo.ResumeAE
            Me._AESuspended = False
        End Sub

        Public Sub SuspendAE() Implements IObjectSyncInfo.SuspendAE
            Me._AESuspended = True
        End Sub

        ''' <summary>
        ''' Never written, because GetObjectData skips it by name.
        ''' </summary>
        Private pSerializedMembers As String = ""

        ''' <summary>
        ''' Initializes a new instance of the <see cref="TORTERIOLayer" /> class.
        ''' </summary>
        ''' <param name="info">Die SerializationInfo</param>
        ''' <param name="context">Der StreamingContext</param>
        Public Sub New(info As SerializationInfo, context As StreamingContext)
            ' Field initializers run before this body, so fields missing from the stream keep
            ' their declared defaults. Entries with no matching field are ignored.
            MyBase.New()
            If m_TypeFieldInfo Is Nothing Then
                GetClassTypeInfos()
            End If
            Dim myEnum As SerializationInfoEnumerator = info.GetEnumerator()
            While myEnum.MoveNext()
                Dim entry As SerializationEntry = myEnum.Current
                If m_TypeFieldInfo.ContainsKey(entry.Name) Then
                    Dim fieldInfo As System.Reflection.FieldInfo = m_TypeFieldInfo.Item(entry.Name)
                    ' Only the short type name is compared. On a mismatch the value is read
                    ' through info.GetValue, which converts it to the field type.
                    If entry.ObjectType.Name = fieldInfo.FieldType.Name Then
                        fieldInfo.SetValue(Me, entry.Value)
                    Else
                        Dim x As Object = info.GetValue(entry.Name, fieldInfo.FieldType)
                        fieldInfo.SetValue(Me, x)
                    End If
                End If
            End While
            ' A new GUID is assigned on every load. Unsaved fields, such as the pens, brushes and
            ' image cache, start as Nothing and are rebuilt on demand.
            LayerGUID = System.Guid.NewGuid.ToString
        End Sub

        ''' <summary>
        ''' Gibt die ObjectData für die Serialisierung zurück.
        ''' </summary>
        ''' <param name="info">Die SerializationInfo</param>
        ''' <param name="context">Der StreamingContext</param>
        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            If m_TypeFieldInfo Is Nothing Then
                GetClassTypeInfos()
            End If
            Dim dontserialize As Boolean
            For Each value As Reflection.FieldInfo In m_TypeFieldInfo.Values
                ' dontserialize set to True means the field is written. The checks below clear it.
                dontserialize = True
                If value.Name = "pGraphObjects" AndAlso ISHGDocument.DontSaveGObj Then
                    dontserialize = False
                ElseIf value.Name = "pLayerManager" AndAlso ISHGDocument.DontSaveInnerLayermanager Then
                    dontserialize = False
                ElseIf value.Name = "pSerializedMembers" Then
                    dontserialize = False
                End If
                If dontserialize Then info.AddValue(value.Name, value.GetValue(Me))
            Next
        End Sub

        ''' <summary>
        ''' Wird aufgerufen, wenn die Deserialisierung abgeschlossen ist
        ''' </summary>
        ''' <param name="sender">Der deserialisierende Thread</param>
        Public Overridable Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization
        End Sub

        ''' <summary>
        ''' Ermittelt das Type-Objekt dieser Objekt-Instanz und füllt damit
        ''' schneller zugreifbare Strukturen um Anzahl und Bezeichnung der
        ''' Attributwerte (Member) zu ermitteln.
        ''' </summary>
        Private Sub GetClassTypeInfos()
            Dim type As Type = Me.GetType()
            ' Shared fields such as pSelectAlpha are excluded by BindingFlags.Instance, and
            ' NonSerialized ones by the check below.
            Dim fields As Reflection.FieldInfo() = type.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            m_TypeFieldInfo = New Dictionary(Of String, Reflection.FieldInfo)
            For i As Integer = 0 To fields.Length - 1
                If Not fields(i).IsNotSerialized Then
                    m_TypeFieldInfo.Add(fields(i).Name, fields(i))
                End If
            Next
        End Sub

#End Region

#Region "IKeyValue"

        Public Function GetKey() As Object Implements IKeyValue.GetKey
            ' The key is the Name, the same string other layers use to refer to this one.
            Return pName
        End Function
#End Region

    End Class


End Namespace
