' DOX.Framework.Core: the host's object register (PIDX entries in schema TORTERIO_DOX, application
' spaces, dialogs). Missing from the code base; written from Begehung.Core's callers, members used only.
Imports System.Data.Common
Imports System.Windows
Imports System.Runtime.CompilerServices
Imports Microsoft.Practices.Unity
Imports TORTERIO.XMLStructure
Imports TORTERIO.Wpf.Controls.VTreeView

Namespace Global.DOX.Framework.Core
    Public Enum PIDXEntryState
        None = 0
        ChangeAdd = 10
        Deleted = 90
    End Enum

    ''' <summary>A hierarchical id: parts joined by "-" (parent "12-3", child "12-3-7").</summary>
    Public Class HID
        Private ReadOnly m_Text As String
        Public Sub New(text As String)
            m_Text = If(text, String.Empty)
        End Sub
        ''' <summary>The last part ("7" of "12-3-7").</summary>
        Public ReadOnly Property Part As String
            Get
                Return m_Text.Substring(m_Text.LastIndexOf("-"c) + 1)
            End Get
        End Property
        Public ReadOnly Property Parent As HID
            Get
                Dim p = GetHIDParent(m_Text)
                Return If(p = String.Empty, Nothing, New HID(p))
            End Get
        End Property
        Public Shared Function GetHIDParent(hid As String) As String
            Dim i = hid.LastIndexOf("-"c)
            Return If(i < 0, String.Empty, hid.Substring(0, i))
        End Function
        Public Overrides Function ToString() As String
            Return m_Text
        End Function
        Public Shared Widening Operator CType(h As HID) As String
            Return If(h Is Nothing, Nothing, h.m_Text)
        End Operator
        Public Shared Widening Operator CType(s As String) As HID
            Return New HID(s)
        End Operator
    End Class

    Public Module HIDExtensions
        <Extension()>
        Public Function GetHIDParent(hid As String) As String
            Return Core.HID.GetHIDParent(hid)
        End Function
    End Module

    ''' <summary>One register entry (row of TORTERIO_DOX.PIDX).</summary>
    Public Class PIDXEntry
        Public Property UID As Guid
        Public Property HID As HID
        Public Property Name As String
        Public Property Desc As String
        Public Property Comment As String
        Public Property Amount As Object
        Public Property SerialNr As String
        Public Property SerialNr2 As String
        Public Property SortValue As String
        Public Property TypeId As Guid
        Public Property Intend As Integer
        Public Property State As PIDXEntryState

        Public Shared Function FromRow(row As DataRow, entry As PIDXEntry) As PIDXEntry
            If entry Is Nothing Then entry = New PIDXEntry
            Dim v = Function(c As String) If(row.Table.Columns.Contains(c) AndAlso Not IsDBNull(row(c)), row(c), Nothing)
            entry.UID = If(v("UID"), Guid.Empty)
            entry.HID = New HID(CStr(v("HID")))
            entry.Name = CStr(v("NAME"))
            entry.Desc = CStr(v("DESCRIPTION"))
            entry.Comment = CStr(v("COMMENT"))
            entry.Amount = v("AMOUNT")
            entry.SerialNr = CStr(v("SERIALNR"))
            entry.SerialNr2 = CStr(v("SERIALNR2"))
            entry.SortValue = CStr(v("SORTVALUE"))
            entry.TypeId = If(v("TYPE_UID"), Guid.Empty)
            entry.Intend = entry.HID.ToString().Split("-"c).Length - 1
            entry.State = CType(CInt(If(v("STATE"), 0)), PIDXEntryState)
            Return entry
        End Function
    End Class

    ''' <summary>An entry read through a view; OriginalHID is its HID in the register.</summary>
    Public Class PIDXViewEntry
        Inherits PIDXEntry
        Public Property OriginalHID As HID
    End Class

    Public Class PIDXTemplateEntry
        Inherits PIDXEntry
    End Class

    Public Class ElementHistAddArgs
        Public Property DOXElement As PIDXEntry
    End Class

    Public Class ObjectTypeFieldDefinition
        Public Property Name As String
        Public Property DisplayName As String
    End Class

    Public Class ObjectType
        Public Property TypeId As Guid
        Public Property TableName As String
        Public Property Properties As New Dictionary(Of String, ObjectTypeFieldDefinition)
    End Class

    Public Class AppSpaceSecurity
        ''' <summary>HID prefixes the user may see; Nothing = all.</summary>
        Public Property AssignedHIDs As List(Of String)
        Public Function IsHidAssigned(hid As Object) As Boolean
            If AssignedHIDs Is Nothing Then Return True
            Dim h = hid.ToString()
            Return AssignedHIDs.Any(Function(a) h = a OrElse h.StartsWith(a & "-"))
        End Function
    End Class

    Public Class ApplicationSpace
        Public Property Id As Guid
        Public Property Name As String
        Public Property ObjectTypes As New Dictionary(Of Guid, ObjectType)
        Public Property SecurityProvider As New AppSpaceSecurity
        Public Property UnityContainer As UnityContainer
    End Class

    ''' <summary>The application spaces the host loaded.</summary>
    Public Class Infrastructure
        Public Shared Property AppSpaces As New Dictionary(Of Guid, ApplicationSpace)
        Public Shared Property InfrastructureContainer As New UnityContainer
    End Class

    Public Class DataAppSpaces
        Public Shared Function SelectAppSpace(ds As TORTERIODataSource, uid As Guid) As ApplicationSpace
            If Infrastructure.AppSpaces.ContainsKey(uid) Then Return Infrastructure.AppSpaces(uid)
            Dim t = ds.RunQuery("SELECT NAME FROM TORTERIO_DOX.APPSPACES WHERE UID = @uid", ds.GetNewParameter("@uid", uid))
            Return New ApplicationSpace With {.Id = uid, .Name = If(t.Rows.Count > 0, t.Rows(0)(0).ToString(), String.Empty)}
        End Function
    End Class

    Public Class DataElements
        Public Enum Side
            AssignedToReferenceObject
        End Enum

        Private Const PidxSelect As String = "SELECT * FROM TORTERIO_DOX.PIDX "

        Public Shared Function SelectAssignTypes(ds As TORTERIODataSource) As DataTable
            Return ds.RunQuery("SELECT * FROM TORTERIO_DOX.ASSIGN_TYPES")
        End Function

        ''' <summary>Elements assigned (PIDX_ASSIGNS) to the given reference keys (RKV ids).</summary>
        Public Shared Function SelectAssignedElements(ds As TORTERIODataSource, appSpace As ApplicationSpace, assignTypeId As Object, keys As String(), Optional side As Side = Side.AssignedToReferenceObject, Optional withDetails As Boolean = False) As DataTable
            Dim res As DataTable = Nothing
            For Each k In keys
                Dim t = ds.RunQuery("SELECT p.* FROM TORTERIO_DOX.PIDX p JOIN TORTERIO_DOX.PIDX_ASSIGNS a ON a.HID = p.HID WHERE a.ASSIGN_TYPE_ID = @typ AND a.REF_KEY = @key",
                                    ds.GetNewParameter("@typ", assignTypeId), ds.GetNewParameter("@key", k))
                If res Is Nothing Then res = t Else res.Merge(t)
            Next
            Return If(res, New DataTable)
        End Function

        Public Shared Function SelectElement(ds As TORTERIODataSource, hid As HID) As PIDXEntry
            Dim t = ds.RunQuery(PidxSelect & "WHERE HID = @hid", ds.GetNewParameter("@hid", hid.ToString()))
            Return If(t.Rows.Count = 0, Nothing, PIDXEntry.FromRow(t.Rows(0), Nothing))
        End Function

        ''' <summary>An entry of the view (pidx) over the register, found by its original HID.</summary>
        Public Shared Function SelectViewElementByOrigHID(ds As TORTERIODataSource, hid As HID, pidx As String) As PIDXEntry
            Dim t = ds.RunQuery("SELECT * FROM TORTERIO_DOX.PIDX_VIEWS WHERE VIEW_NAME = @pidx AND ORIG_HID = @hid",
                                ds.GetNewParameter("@pidx", pidx), ds.GetNewParameter("@hid", hid.ToString()))
            If t.Rows.Count = 0 Then Return Nothing
            Dim e = CType(PIDXEntry.FromRow(t.Rows(0), New PIDXViewEntry), PIDXViewEntry)
            e.OriginalHID = hid
            Return e
        End Function

        Public Shared Function SelectFullElement(ds As TORTERIODataSource, entry As PIDXEntry) As DataRow
            Dim h = If(TypeOf entry Is PIDXViewEntry, CType(entry, PIDXViewEntry).OriginalHID, entry.HID)
            Dim t = ds.RunQuery(PidxSelect & "WHERE HID = @hid", ds.GetNewParameter("@hid", h.ToString()))
            Return If(t.Rows.Count = 0, Nothing, t.Rows(0))
        End Function

        Public Shared Function SelectFullElements(ds As TORTERIODataSource, hids As List(Of String), pidx As String) As DataSet
            Dim dst As New DataSet
            Dim t As New DataTable("PIDX")
            For Each h In hids
                t.Merge(ds.RunQuery(PidxSelect & "WHERE HID = @hid", ds.GetNewParameter("@hid", h)))
            Next
            dst.Tables.Add(t)
            Return dst
        End Function

        Public Shared Function SelectElementsByRKV_ID(ds As TORTERIODataSource, rkvId As String) As DataTable
            Return ds.RunQuery(PidxSelect & "WHERE RKV_ID = @rkv", ds.GetNewParameter("@rkv", rkvId))
        End Function

        Public Shared Function SelectRootElementsTypes(ds As TORTERIODataSource) As DataTable
            Return ds.RunQuery("SELECT DISTINCT TYPE_UID FROM TORTERIO_DOX.PIDX WHERE HID NOT LIKE '%-%'")
        End Function

        Public Shared Function SelectRootElements(ds As TORTERIODataSource, typeUid As Object) As DataTable
            Return ds.RunQuery(PidxSelect & "WHERE HID NOT LIKE '%-%' AND TYPE_UID = @typ", ds.GetNewParameter("@typ", typeUid))
        End Function

        Public Shared Function SelectChildElements(ds As TORTERIODataSource, hid As String) As DataTable
            Return ds.RunQuery(PidxSelect & "WHERE HID LIKE @hid AND HID NOT LIKE @grand ORDER BY HID",
                               ds.GetNewParameter("@hid", hid & "-%"), ds.GetNewParameter("@grand", hid & "-%-%"))
        End Function

        ''' <summary>Writes a new register entry and returns its row (column 0 = UID).</summary>
        Public Shared Function InsertElement(ds As TORTERIODataSource, hid As String, typeId As Guid, name As String, desc As String, comment As String, serialNr As String,
                                             amount As Integer, isTemplate As Boolean, refId As Object, tableName As String, userId As Integer) As DataRow
            Dim uid = Guid.NewGuid
            ds.ExcecuteNonQuery("INSERT INTO TORTERIO_DOX.PIDX (UID, HID, TYPE_UID, NAME, DESCRIPTION, COMMENT, SERIALNR, AMOUNT, STATE, CRUID) VALUES (@uid, @hid, @typ, @name, @desc, @com, @sn, @amount, 0, @user)",
                ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@typ", typeId), ds.GetNewParameter("@name", name),
                ds.GetNewParameter("@desc", desc), ds.GetNewParameter("@com", comment), ds.GetNewParameter("@sn", serialNr), ds.GetNewParameter("@amount", amount), ds.GetNewParameter("@user", userId))
            Return ds.RunQuery("SELECT UID, HID FROM TORTERIO_DOX.PIDX WHERE UID = @uid", ds.GetNewParameter("@uid", uid)).Rows(0)
        End Function

        Public Shared Sub UpdateElementState(ds As TORTERIODataSource, uid As Object, state As PIDXEntryState, userId As Integer)
            ds.ExcecuteNonQuery("UPDATE TORTERIO_DOX.PIDX SET STATE = @state WHERE UID = @uid", ds.GetNewParameter("@state", CInt(state)), ds.GetNewParameter("@uid", uid))
        End Sub
    End Class

    Public Class DataTemplates
        Public Shared Function SelectTemplateRootElements(ds As TORTERIODataSource, appSpaceId As Guid) As List(Of PIDXTemplateEntry)
            Dim t = ds.RunQuery("SELECT * FROM TORTERIO_DOX.PIDX WHERE IS_TEMPLATE = 1 AND HID NOT LIKE '%-%' AND APPSPACE_UID = @app", ds.GetNewParameter("@app", appSpaceId))
            Return t.Rows.Cast(Of DataRow).Select(Function(r) CType(PIDXEntry.FromRow(r, New PIDXTemplateEntry), PIDXTemplateEntry)).ToList()
        End Function
    End Class

    Public Class DOXImageAssign
        Public Property ImageId As Guid
        Public Property XId As String
        Public Property XKey As String
    End Class

    Public Class DOXImage
        Public Property Image As Object
    End Class

    Public Class DataImages
        Public Shared Function SelectImageAssignes(ds As TORTERIODataSource, container As IUnityContainer) As Dictionary(Of Guid, DOXImageAssign)
            Dim res As New Dictionary(Of Guid, DOXImageAssign)
            For Each r As DataRow In ds.RunQuery("SELECT ID, IMAGE_UID, XID, XKEY FROM TORTERIO_DOX.IMAGE_ASSIGNS").Rows
                res(r("ID")) = New DOXImageAssign With {.ImageId = r("IMAGE_UID"), .XId = r("XID").ToString(), .XKey = r("XKEY").ToString()}
            Next
            Return res
        End Function

        ''' <summary>The stored picture as a BitmapImage (WPF).</summary>
        Public Shared Function SelectImage(ds As TORTERIODataSource, id As Guid) As DOXImage
            Dim t = ds.RunQuery("SELECT DATA FROM TORTERIO_DOX.IMAGES WHERE UID = @id", ds.GetNewParameter("@id", id))
            Dim img As New DOXImage
            If t.Rows.Count > 0 AndAlso Not IsDBNull(t.Rows(0)(0)) Then
                Dim bmp As New System.Windows.Media.Imaging.BitmapImage
                bmp.BeginInit()
                bmp.StreamSource = New IO.MemoryStream(CType(t.Rows(0)(0), Byte()))
                bmp.EndInit()
                img.Image = bmp
            End If
            Return img
        End Function
    End Class

    Public Class DataResponsibles
        Public Shared Function SelectElementResponsiblesTable(ds As TORTERIODataSource, hid As String) As DataTable
            Return ds.RunQuery("SELECT * FROM TORTERIO_DOX.RESPONSIBLES WHERE HID = @hid", ds.GetNewParameter("@hid", hid))
        End Function
        ''' <summary>Person types by id; each row holds TypeName.</summary>
        Public Shared Function SelectResponsiblesTypesDict(ds As TORTERIODataSource) As Dictionary(Of Integer, DataRow)
            Return ds.RunQuery("SELECT ID, NAME AS TypeName FROM TORTERIO_DOX.RESPONSIBLE_TYPES").Rows.Cast(Of DataRow).ToDictionary(Function(r) CInt(r("ID")), Function(r) r)
        End Function
    End Class

    Public Class SecTreeAssignment
        Public Enum TreeScope
            Element = 0
            Subtree = 1
        End Enum
    End Class

    ''' <summary>A register entry as tree node; children are the entries one HID level below.</summary>
    Public Class PIDXNode
        Inherits TreeNode
        Protected m_ds As TORTERIODataSource
        Protected m_AppSpace As ApplicationSpace
        Public Property PIDXElement As PIDXEntry

        Public Sub New(parent As TreeNode)
            MyBase.New(parent)
        End Sub

        Public Sub New(entry As PIDXEntry, parent As TreeNode, ds As TORTERIODataSource, appSpace As ApplicationSpace, Optional lazyLoading As Boolean = True)
            MyBase.New(parent)
            PIDXElement = entry
            m_ds = ds
            m_AppSpace = appSpace
            Name = entry.Name
            If Not lazyLoading Then UpdateChildren()
        End Sub

        Public Shadows Property Parent As PIDXNode
            Get
                Return TryCast(MyBase.Parent, PIDXNode)
            End Get
            Set(value As PIDXNode)
                MyBase.Parent = value
            End Set
        End Property

        Public ReadOnly Property HID As String
            Get
                Return If(PIDXElement Is Nothing, Nothing, PIDXElement.HID.ToString())
            End Get
        End Property

        Public Overrides Sub UpdateChildren()
            UpdateChildrenGeneric(Of PIDXNode)()
        End Sub

        Protected Overrides Sub UpdateChildrenGeneric(Of T As TreeNode)()
            MyBase.UpdateChildrenGeneric(Of T)()
            If m_ds Is Nothing OrElse PIDXElement Is Nothing Then Return
            For Each r As DataRow In DataElements.SelectChildElements(m_ds, HID).Rows
                Dim e = PIDXEntry.FromRow(r, Nothing)
                If e.State <> PIDXEntryState.Deleted Then
                    m_Children.Add(CType(Activator.CreateInstance(GetType(T), e, Me, m_ds, m_AppSpace, True), TreeNode))
                End If
            Next
        End Sub
    End Class

    ''' <summary>Base of the register trees' view models.</summary>
    Public Class ObjectTreeViewModel
        Implements ComponentModel.INotifyPropertyChanged
        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
        Protected m_ds As TORTERIODataSource
        Protected m_AppSpace As ApplicationSpace
        Protected m_TreeData As TreeData
        Protected m_SelectedNode As PIDXNode
        Protected m_SearchResult As List(Of PIDXEntry)
        Protected m_Container As IUnityContainer
        Private m_SelectedNodes As IList
        Public Property IsTemplateRegion As Boolean
        Public Property SearchText As String

        Public Sub New(ds As TORTERIODataSource, appSpace As ApplicationSpace, treeData As TreeData, ev As Microsoft.Practices.Prism.Events.IEventAggregator, container As IUnityContainer)
            m_ds = ds
            m_AppSpace = appSpace
            m_TreeData = treeData
            m_Container = container
        End Sub

        Public Overridable Property TreeData As TreeData
            Get
                Return m_TreeData
            End Get
            Set(value As TreeData)
                m_TreeData = value
            End Set
        End Property

        Public Overridable Property SelectedNode As PIDXNode
            Get
                Return m_SelectedNode
            End Get
            Set(value As PIDXNode)
                m_SelectedNode = value
            End Set
        End Property

        Public Overridable Property SelectedNodes As IList
            Get
                Return m_SelectedNodes
            End Get
            Set(value As IList)
                m_SelectedNodes = value
            End Set
        End Property

        Public Overridable ReadOnly Property ContextMenu As System.Windows.Controls.ContextMenu
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable Sub LoadTreeData()
        End Sub

        ''' <summary>Entries whose name contains SearchText (templates or elements).</summary>
        Public Overridable Sub PerformSearch()
            If String.IsNullOrEmpty(SearchText) Then
                m_SearchResult = Nothing
                Return
            End If
            Dim t = m_ds.RunQuery("SELECT * FROM TORTERIO_DOX.PIDX WHERE NAME LIKE @s AND IS_TEMPLATE = @tpl",
                                  m_ds.GetNewParameter("@s", "%" & SearchText & "%"), m_ds.GetNewParameter("@tpl", If(IsTemplateRegion, 1, 0)))
            m_SearchResult = t.Rows.Cast(Of DataRow).Select(Function(r) PIDXEntry.FromRow(r, Nothing)).ToList()
        End Sub

        Protected Sub OnPropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(name))
        End Sub
    End Class
End Namespace

Namespace Global.DOX.Framework.Core.ModuleLayers.WI
    Public Class DBLayerWI
        Public Shared Function SelectTypeAssignedDefinitions(ds As TORTERIODataSource, typeId As Guid) As DataTable
            Return ds.RunQuery("SELECT * FROM TORTERIO_DOX.OT_MT_ASSIGN WHERE TYPE_UID = @typ", ds.GetNewParameter("@typ", typeId))
        End Function

        ''' <summary>The maintenance list (MT_INSLIST) of an element.</summary>
        Public Shared Function SelectMaintainList(ds As TORTERIODataSource, typeId As Guid, hid As String, a As Boolean, b As Boolean, c As Boolean, d As Boolean, e As Boolean) As DataTable
            Return ds.RunQuery("SELECT * FROM TORTERIO_DOX.MT_INSLIST WHERE HID = @hid", ds.GetNewParameter("@hid", hid))
        End Function
    End Class
End Namespace
