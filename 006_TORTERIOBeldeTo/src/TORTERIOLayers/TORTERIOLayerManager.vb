' Keeps a named tree of drawing layers for a document. Every layer sits in one hash list keyed by
' its name, and each parent records its children as keys of its SubLayers collection, so both must
' be updated together when layers are added, renamed or removed. The constructor creates a root
' layer named by RootLayer, which acts as the default parent and the top of the tree. Renames and
' deletions also update the document's graph objects, but only after SetDocument has been called;
' otherwise only the layer structure changes. Serialization copies fields by reflection and can
' restrict the saved layers to one via Layer2Save, and loading rebuilds the hash list and the root
' reference.
Imports System.Windows.Forms
Imports System.Runtime.Serialization
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.BeldeTo.TORTERIODocuments

Namespace TORTERIOLayers
''' <summary>
''' Verwaltung der Layer für die TORTERIOGraphics in der TORTERIO 
''' </summary>
<Serializable()> Public Class TORTERIOLayerManager
    Implements ISerializable, IDeserializationCallback
    Implements IObjectSyncInfo

    ''' <summary>
    ''' Not serialized; after loading it is refilled by StdLayer or OnDeserialization from the entry
    ''' keyed RootLayer.
    ''' </summary>
    <NonSerialized()> Dim pStdLayer As TORTERIOLayer
    ''' <summary>
    ''' Holds every layer keyed by its name. Parent links and the current layer are stored as names
    ''' and looked up here.
    ''' </summary>
    Dim pAllLayers As New TORTERIOHashArrayList
    ''' <summary>
    ''' Name and hash key of the root layer; RepairLayerStructure recreates it if it is absent.
    ''' </summary>
    Public Const RootLayer As String = "TORTERIO"
    <NonSerialized()> Dim pDocument As TORTERIO.BeldeTo.TORTERIODocuments.ISHGDocument
    <NonSerialized()> Dim pCurrentLayer As TORTERIOLayer
    ''' <summary>
    ''' Serialized name of the current layer. CurrentLayer resolves it against pAllLayers on each
    ''' read, so it survives saving while pCurrentLayer does not.
    ''' </summary>
    Dim pCurrentLayerName As String
    ''' <summary>
    ''' When non-empty, GetObjectData writes only the layer with this name. It is not serialized
    ''' itself, so a loaded manager starts with an empty string and saves all layers.
    ''' </summary>
    <NonSerialized()> Dim pLayer2Save As String = ""
    <NonSerialized()> Dim pCurrentLayerChangedEvent As CurrentLayerChanged
    <NonSerialized()> Public Event CurrentLayerChangedEvent As CurrentLayerChanged
    Public Delegate Sub CurrentLayerChanged(ByVal CurLayer As TORTERIOLayer)


    ''' <summary>
    ''' A single delegate slot that SetCurrentLayer invokes before raising CurrentLayerChangedEvent;
    ''' assigning a new value replaces any earlier handler.
    ''' </summary>
    Public Property CurLayerChangedEv As CurrentLayerChanged
        Get
            Return pCurrentLayerChangedEvent
        End Get
        Set(ByVal value As CurrentLayerChanged)
            pCurrentLayerChangedEvent = value
        End Set
    End Property


    ''' <summary>
    ''' liefert den Standardlayer der Layerverwaltung
    ''' </summary>
    Public ReadOnly Property StdLayer As TORTERIOLayer
        Get
            ' Lazily fills the cache, which is Nothing after deserialization until
            ' OnDeserialization or this getter sets it.
            If pStdLayer Is Nothing Then
                pStdLayer = pAllLayers.Item(RootLayer)
            End If
            Return pStdLayer
        End Get
    End Property
    ''' <summary>
    ''' liefert den aktuellen Layer der Layerverwaltung
    ''' </summary>
    Public ReadOnly Property CurrentLayer As TORTERIOLayer
        Get
            ' Looked up by name on every call, so a rename done through ChangeLayerName stays in
            ' effect.
            Return pAllLayers.Item(pCurrentLayerName)
        End Get
    End Property
    ''' <summary>
    ''' liefert alle in der Verwaltung befindlichen Layer
    ''' </summary>
    Public ReadOnly Property Layers As TORTERIOHashArrayList
        Get
            Return pAllLayers
        End Get
    End Property
    ''' <summary>
    ''' liefert alle in der Verwaltung befindlichen Layer
    ''' </summary>
    Public ReadOnly Property AllLayers As TORTERIOHashArrayList
        Get
            Return pAllLayers
        End Get
    End Property

    Public Property Layer2Save As String
        Get
            Return pLayer2Save
        End Get
        Set(value As String)
            pLayer2Save = value
        End Set
    End Property


    ''' <summary>
    ''' fügt einen neuen Layer hinzu
    ''' </summary>
    ''' <returns>den neuen Layer</returns>
    Public Function AddLayer(ByVal Name As String) As TORTERIOLayer
        ' The root layer becomes the parent. Any exception, such as one from Add for a name
        ' already present, yields Nothing.
        Try
            Dim myNewLayer As New TORTERIOLayer(Name, pStdLayer, Me)
            pAllLayers.Add(myNewLayer, myNewLayer.Name)
            If pStdLayer IsNot Nothing Then pStdLayer.AddSubLayer(myNewLayer) ' so GetLayersAsTree shows it
            Return myNewLayer
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the one-argument overload, an existing layer with the same name is replaced instead
    ''' of causing a failure. Nothing is returned when Parent names no layer.
    ''' </summary>
    Public Function AddLayer(ByVal Name As String, ByVal Parent As String) As TORTERIOLayer
        Dim myPLayer As TORTERIOLayer = pAllLayers.Item(Parent)
        Dim myNewLayer As TORTERIOLayer = Nothing
        Try
            If Not myPLayer Is Nothing Then
                myNewLayer = New TORTERIOLayer(Name, myPLayer, Me)
                If Not myNewLayer Is Nothing Then
                    If pAllLayers.ContainsKey(Name) Then
                        pAllLayers.Item(myNewLayer.Name) = myNewLayer
                    Else
                        pAllLayers.Add(myNewLayer, myNewLayer.Name)
                    End If
                    ' The parent's child list is created on first use; children are stored as keys
                    ' with empty values.
                    If myPLayer.SubLayers Is Nothing Then
                        myPLayer.SubLayers = New Specialized.NameValueCollection
                    End If
                    myPLayer.SubLayers.Add(String.Copy(myNewLayer.Name), "")
                    Return myNewLayer
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' nimmt einen TORTERIOLayer auf und bindet diesen in die HashListe und an den Parent ein
    ''' </summary>
    Public Sub AddLayer(ByRef layer As TORTERIOLayer, ByVal parent As TORTERIOLayer)
        ' The parent is resolved by name in this manager, so the object passed only supplies the
        ' name. If no layer has that name, nothing is added.
        Dim myPLayer As TORTERIOLayer = pAllLayers.Item(parent.Name)
        If Not myPLayer Is Nothing Then
            If Not layer Is Nothing Then
                If pAllLayers.ContainsKey(layer.Name) Then
                    pAllLayers.Item(layer.Name) = layer
                Else
                    pAllLayers.Add(layer, layer.Name)
                End If
                If myPLayer.SubLayers Is Nothing Then
                    myPLayer.SubLayers = New Specialized.NameValueCollection
                End If
                myPLayer.SubLayers.Add(String.Copy(layer.Name), "")
            End If
        End If
    End Sub


    ''' <summary>
    ''' Entfernt einen Layer 
    ''' </summary>
    ''' <param name="Name">Name des zu entfernenden Layers</param>
    ''' <returns>true/false</returns>
    Public Function RemoveLayer(ByVal Name As String, Optional ByVal deleteGrapObjects As Boolean = False) As Boolean
        Dim ret As Boolean = False
        Try
            Dim myLayer As TORTERIOLayer = pAllLayers.Item(Name)
            If Not myLayer Is Nothing Then
                ' A layer that still holds graph elements is kept, and False is returned, unless
                ' deleteGrapObjects is True.
                If Not myLayer.ContainsGraphElements Or deleteGrapObjects Then
                    ' Detaches the layer from its parent first so GetLayersAsTree no longer lists
                    ' it, then deletes its objects, then removes it from the hash list. Any
                    ' exception along the way gives False.
                    If Not myLayer.ParentLayer Is Nothing Then
                        myLayer.ParentLayer.RemoveSubLayer(myLayer)
                    End If
                    If deleteGrapObjects Then
                        DeleteGraphObjectByLayerName(myLayer.Name)
                    End If
                    pAllLayers.Remove(myLayer.Name)
                    myLayer = Nothing
                    ret = True
                End If
            End If
        Catch ex As Exception
            ret = False
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Ändert den Namen eines Layers
    ''' </summary>
    ''' <param name="OldName">Alter Name</param>
    ''' <param name="NewName">Neuer Name</param>
    ''' <returns>der geänderte Layer</returns>
    Public Function ChangeLayerName(ByVal OldName As String, ByVal NewName As String) As TORTERIOLayer
        Dim ret As TORTERIOLayer = Nothing
        ' An unchanged name returns Nothing, the same result as a missing layer.
        If OldName = NewName Then
            Exit Function
        End If
        Dim myLayer As TORTERIOLayer = pAllLayers.Item(OldName)
        If Not myLayer Is Nothing Then
            Try
                ' Re-keying comes first; if it fails, nothing else has changed yet and Nothing is
                ' returned.
                pAllLayers.ChangeKey(OldName, NewName)
            Catch ex As Exception
                Return Nothing
            End Try
            ' The parent's child key is replaced first, then graph objects are moved, then the
            ' layer itself and the current layer name follow, so all name references agree
            ' afterwards. Example: renaming "A" to "B" under the root turns the root's child key
            ' "A" into "B" and sets every object with LayerName "A" to "B".
            If Not myLayer.ParentLayer Is Nothing Then
                myLayer.ParentLayer.SubLayers.Remove(OldName)
                myLayer.ParentLayer.SubLayers.Add(String.Copy(NewName), "")
            End If
            Me.ChangeGraphObjectLayer(OldName, NewName)
            myLayer.SetNewName(NewName)
            If pCurrentLayerName = OldName Then
                pCurrentLayerName = NewName
            End If
            ret = myLayer
            Return ret
        End If
    End Function

    ''' <summary>
    ''' Only objects implementing ISHGBase with a Layer set are changed. The collection is iterated
    ''' directly because only properties change, not its membership.
    ''' </summary>
    Private Sub ChangeGraphObjectLayer(ByVal oldName As String, ByVal newName As String)
        If Not pDocument Is Nothing Then
            For Each myObj As Object In pDocument.GraphObjects
                If TypeOf myObj Is ISHGBase Then
                    Dim myGBase As ISHGBase = myObj
                    If Not myGBase.Layer Is Nothing Then
                        If myGBase.LayerName = oldName Then
                            myGBase.LayerName = newName
                        End If
                    End If

                End If
            Next
        End If
    End Sub

    Private Sub DeleteGraphObjectByLayerName(name As String)
        If Not pDocument Is Nothing Then

            ' Iterates a snapshot from ToArray because RemoveGraphObject changes the collection
            ' during the loop.
            For Each myObj As Object In pDocument.GraphObjects.ToArray
                If (TypeOf myObj Is ISHGBase) Then
                    Dim myGBase As ISHGBase = myObj
                    If Not myGBase.Layer Is Nothing Then
                        If myGBase.LayerName = name Then
                            pDocument.RemoveGraphObject(myGBase)
                        End If
                    End If
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' liefert einen Layer
    ''' </summary>
    ''' <param name="Name">Name des gewünschten Layers</param>
    ''' <returns>Referenz auf den eventuell gefundenen Layer</returns>
    Public Function GetLayer(ByVal Name As String) As TORTERIOLayer
        Return pAllLayers.Item(Name)
    End Function
    ''' <summary>
    ''' liefert die Liste aller Layer
    ''' </summary>
    ''' <returns>Liste der Layer</returns>
    Public Function GetLayers() As TORTERIOHashArrayList
        Return pAllLayers
    End Function
    ''' <summary>
    ''' liefert die Liste aller Layer als Treeview zurück
    ''' </summary>
    Public Function GetLayersAsTree() As TreeNode
        ' The returned node is labelled "Top" and tagged with the root layer; its children come
        ' from LayersPass.
        Dim ret As New TreeNode("Top")
        ret.Tag = pStdLayer
        If Not pStdLayer.SubLayers Is Nothing Then
            LayersPass(pStdLayer.SubLayers.Keys, ret)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' setzt den aktuellen Layer. siehe: CurrentLayerChangedEvent und CurLayerChangedEv
    ''' </summary>
    ''' <param name="Name">Name des Layers</param>
    ''' <returns>true/false</returns>
    Public Function SetCurrentLayer(ByVal Name As String) As Boolean
        ' An unknown name leaves the current layer unchanged and returns False without notifying
        ' anyone.
        Dim myLayer As TORTERIOLayer = pAllLayers.Item(Name)
        If myLayer Is Nothing Then
            Return False
        End If
        pCurrentLayerName = Name
        ' The delegate property is called before the event, and both receive the layer just looked
        ' up.
        If Not pCurrentLayerChangedEvent Is Nothing Then
            pCurrentLayerChangedEvent(pAllLayers.Item(pCurrentLayerName))
        End If
        RaiseEvent CurrentLayerChangedEvent(pAllLayers.Item(pCurrentLayerName))
        Return True
    End Function

    ''' <summary>
    ''' Walks depth-first: each child key becomes a node tagged with its layer, and the walk then
    ''' descends into that layer's SubLayers. Example: a root with child "A" that holds "B" gives
    ''' Top &gt; A &gt; B.
    ''' </summary>
    Private Sub LayersPass(ByVal LayerNames As Specialized.NameObjectCollectionBase.KeysCollection, ByRef TopNode As TreeNode)
        For Each item In LayerNames
            Dim Key As String = item
            Dim myNode As TreeNode = TopNode.Nodes.Add(Key)
            myNode.Tag = Me.AllLayers(Key)
            Dim myLayer As TORTERIOLayer = Me.AllLayers(Key)
            If Not myLayer.SubLayers Is Nothing AndAlso myLayer.SubLayers.Count > 0 Then
                LayersPass(myLayer.SubLayers.Keys, myNode)
            End If
        Next

    End Sub

    Public Sub LayerDrawOrderChanged()
        If Not pDocument Is Nothing Then
            ' Clears the document's Sorted flag after the layer drawing order changes.
            pDocument.GraphObjects.Sorted = False
        End If
    End Sub

    Public Sub New()
        ' The root layer is black, has no parent, and is both the standard and the current layer
        ' of a new manager.
        pStdLayer = New TORTERIOLayer(RootLayer, Drawing.Color.Black, Nothing, Me)
        pAllLayers.Add(pStdLayer, pStdLayer.Name)
        pCurrentLayer = pStdLayer
        pCurrentLayerName = pStdLayer.Name
    End Sub



    ''' <summary>
    ''' überprüft die Layerstruktur auf Fehler und versucht diese zu reparieren
    ''' </summary>
    Public Sub RepairLayerStructure()
        ' Recreates the root if it is missing and marks it as a system layer.
        If pAllLayers.Item(RootLayer) Is Nothing Then
            Me.AddLayer(RootLayer).SystemLayer = True
        End If
        ' All child lists are cleared and then rebuilt from each layer's ParentLayerID, so the
        ' stored parent IDs decide the resulting tree.
        For Each myL As TORTERIOLayer In pAllLayers
            myL.SubLayers.Clear()
        Next
        Dim myStdLayer As TORTERIOLayer = pAllLayers.Item(RootLayer)
        myStdLayer.SystemLayer = True
        For Each myL As TORTERIOLayer In pAllLayers
            ' Non-system layers without a parent ID are assigned to the root. Other layers, except
            ' the root, are listed under the parent named by their ID, or under the root when that
            ' ID matches no layer. Example: a layer "C" with ParentLayerID "X" and no layer "X"
            ' becomes a child of the root.
            If myL.SystemLayer = False AndAlso (myL.ParentLayerID Is Nothing OrElse myL.ParentLayerID.Length = 0) Then
                myL.SetParentLayer(TORTERIOLayerManager.RootLayer)
            ElseIf Not myL Is myStdLayer Then
                Dim myParent As TORTERIOLayer = pAllLayers.Item(myL.ParentLayerID)
                If myParent Is Nothing Then
                    myStdLayer.SubLayers.Add(String.Copy(myL.Name), "")
                Else
                    myParent.SubLayers.Add(String.Copy(myL.Name), "")
                End If
            End If
        Next
    End Sub

#Region "IObjectSyncInfo"

    ''' <summary>
    ''' Change-tracking values are kept as plain strings; the date fields hold the yyyyMMddHHmmss
    ''' text written by SetAEInfo and SetCreateInfo.
    ''' </summary>
    Dim _CreateDateTime As String
    Dim _CreateUser As String
    Dim _CreateComputer As String
    Dim _AEDateTime As String
    Dim _AEUser As String
    Dim _AEComputer As String
    Dim _AEComment As String
    ''' <summary>
    ''' A single flag, not a counter: one ResumeAE undoes any number of SuspendAE calls.
    ''' </summary>
    Dim _AESuspended As Boolean = False
    Property AEComment As String Implements IObjectSyncInfo.AEComment
        Get
            Return _AEComment
        End Get
        Set(ByVal value As String)
            _AEComment = value
        End Set
    End Property

    Property AEComputer As String Implements IObjectSyncInfo.AEComputer
        Get
            Return _AEComputer
        End Get
        Set(ByVal value As String)
            _AEComputer = value
        End Set
    End Property

    Property AEDateTime As String Implements IObjectSyncInfo.AEDateTime
        Get
            Return _AEDateTime
        End Get
        Set(ByVal value As String)
            _AEDateTime = value
        End Set
    End Property

    Property AEUser As String Implements IObjectSyncInfo.AEUser
        Get
            Return _AEUser
        End Get
        Set(ByVal value As String)
            _AEUser = value
        End Set
    End Property

    Property CreateComputer As String Implements IObjectSyncInfo.CreateComputer
        Get
            Return _CreateComputer
        End Get
        Set(ByVal value As String)
            _CreateComputer = value
        End Set
    End Property

    Property CreateDateTime As String Implements IObjectSyncInfo.CreateDateTime
        Get
            Return _CreateDateTime
        End Get
        Set(ByVal value As String)
            _CreateDateTime = value
        End Set
    End Property

    Property CreateUser As String Implements IObjectSyncInfo.CreateUser
        Get
            Return _CreateUser
        End Get
        Set(ByVal value As String)
            _CreateUser = value
        End Set
    End Property

    ''' <summary>
    ''' Setzt die Synchronisationsinformation für Änderungsdatum und Benutzer
    ''' </summary>

    Public Sub SetAEInfo() Implements IObjectSyncInfo.SetAEInfo
        ' While suspended, neither this manager nor the document is stamped.
        If _AESuspended Then
            Exit Sub
        End If
        ' The fixed-width, year-first format makes string order match time order.
        _AEDateTime = Format(Now, "yyyyMMddHHmmss")
        _AEUser = My.User.Name
        _AEComputer = My.Computer.Name
        ' Passes the change on so the document is stamped as changed too.
        If Not pDocument Is Nothing Then
            CType(pDocument, IObjectSyncInfo).SetAEInfo()
        End If
    End Sub

    ''' <summary>
    ''' Setzt die Synchronisationsinformation für Erstellungsdatum und Benutzer
    ''' </summary>

    Public Sub SetCreateInfo() Implements IObjectSyncInfo.SetCreateInfo
        _CreateDateTime = Format(Now, "yyyyMMddHHmmss")
        _CreateUser = My.User.Name
        _CreateComputer = My.Computer.Name
        ' Creation also counts as a change, so the change stamp is set as well unless stamping is
        ' suspended.
        Me.SetAEInfo()
    End Sub

    ''' <summary>
    ''' Setzt den AEComment. Muss möglicherweise mit ResumeAE aufgehoben werden. 
    ''' </summary>
    Sub SetAEComment(ByVal Comment As String) Implements IObjectSyncInfo.SetAEComment
        ' Only the comment is stored; no stamp is set here.
        _AEComment = Comment
    End Sub

    ''' <summary>
    ''' Hebt den letzten SuspendAE auf
    ''' </summary>
    Sub ResumeAE() Implements IObjectSyncInfo.ResumeAE
        _AESuspended = False
    End Sub

    ''' <summary>
    ''' Unterdrückt die Zuweisung der Synchronisationinformationen mittels SetAEInfos
    ''' </summary>
    ''' <remarks>Informationen müssen mit ResumeAE wieder aktiviert werden</remarks>
    Sub SuspendAE() Implements IObjectSyncInfo.SuspendAE
        _AESuspended = True
    End Sub

#End Region

#Region "ISerializable"

    ''' <summary>
    ''' Restores every field not marked NonSerialized under its field name, matching the names
    ''' written by GetObjectData. A field that fails to read is logged via Trace and keeps its
    ''' initial value, and non-serialized fields such as pStdLayer and pDocument stay Nothing.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        Dim objType As Type = Me.GetType()
        Dim myFields() As Reflection.FieldInfo = objType.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        For i As Integer = 0 To myFields.Length - 1
            If myFields(i).IsNotSerialized = False Then
                Try
                    Dim myObj As Object = info.GetValue(myFields(i).Name, myFields(i).FieldType)
                    myFields(i).SetValue(Me, myObj)
                Catch ex As Exception
                    Trace.WriteLine(Reflection.MethodBase.GetCurrentMethod.Name & " " & ex.ToString)
                End Try
            End If
        Next


    End Sub

    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Dim objType As Type = Me.GetType()
        Dim myFields() As Reflection.FieldInfo = objType.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        For i As Integer = 0 To myFields.Length - 1
            If myFields(i).IsNotSerialized = False Then
                ' With Layer2Save set, pAllLayers is written as a new list holding only the first
                ' layer with that name, or no layer if none matches. Every other field is written
                ' as it is.
                If Not Me.pLayer2Save = "" AndAlso myFields(i).Name = "pAllLayers" Then
                    Dim myLst As New TORTERIOHashArrayList
                    For Each p As TORTERIOLayer In Me.pAllLayers
                        If p.Name = Me.pLayer2Save Then
                            myLst.Add(p, p.Name)
                            Exit For
                        End If
                    Next
                    info.AddValue(myFields(i).Name, myLst)
                Else
                    If Me.pLayer2Save = "" AndAlso myFields(i).Name = "pAllLayers" Then
                        Dim myObj As Object = myFields(i).GetValue(Me)
                        info.AddValue(myFields(i).Name, myObj)
                    Else
                        Dim myObj As Object = myFields(i).GetValue(Me)
                        info.AddValue(myFields(i).Name, myObj)
                    End If
                End If
            End If
        Next
    End Sub

#End Region

#Region "IDeserializationCallback"

    ''' <summary>
    ''' Rebuilds the hash list from the loaded layers, dropping any layer whose name is missing or
    ''' empty, then resets the root cache. If an exception occurs before the swap, it is swallowed
    ''' and the list stays as loaded.
    ''' </summary>
    Public Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization
        Dim myList As New TORTERIOHashArrayList
        Try
            For Each L As TORTERIOLayer In Me.pAllLayers
                If Not L.Name Is Nothing AndAlso L.Name.Length > 0 Then
                    myList.Add(L, L.Name)
                End If
            Next
            Me.pAllLayers = myList
            Me.pStdLayer = Me.pAllLayers.Item(RootLayer)
        Catch ex As Exception

        End Try

    End Sub


#End Region


    ''' <summary>erzeugt eine Referenz auf DOC - ISHGDocument </summary>
    Public Sub SetDocument(ByVal doc As TORTERIO.BeldeTo.TORTERIODocuments.ISHGDocument)
        ' Must be called before renames or deletions can update graph objects, and before change
        ' stamps can reach the document.
        pDocument = doc
    End Sub


End Class
End Namespace
