''' <summary>
''' Carries one access rule: whether reading and writing are allowed, a group level, a description
''' and the group it applies to. The constructor starts a comma-terminated list of group ids from
''' that group. AddGroupId, callable only inside the assembly, appends further ids, so the list only
''' ever grows.
''' </summary>
Public Class SecurityPolicy
	Implements ISecurityPolicy
	Private m_Id As Integer
	Private m_ProvidedName As String
	Private m_AllowRead As Boolean
	Private m_AllowWrite As Boolean
	Private m_GroupLevel As Integer
	Private m_Description As String
	Private m_ixFMSGroup As IGroup
	Private m_GroupIds As String
	Public ReadOnly Property Id As Integer Implements ISecurityPolicy.Id
		Get
			Return Me.m_Id
		End Get
	End Property

	Public ReadOnly Property ProvidedName As String Implements ISecurityPolicy.ProvidedName
		Get
			Return Me.m_ProvidedName
		End Get
	End Property

	Public ReadOnly Property AllowRead As Boolean Implements ISecurityPolicy.AllowRead
		Get
			Return Me.m_AllowRead
		End Get
	End Property

	Public ReadOnly Property AllowWrite As Boolean Implements ISecurityPolicy.AllowWrite
		Get
			Return Me.m_AllowWrite
		End Get
	End Property

	Public ReadOnly Property GroupLevel As Integer Implements ISecurityPolicy.GroupLevel
		Get
			Return Me.m_GroupLevel
		End Get
	End Property

	Public ReadOnly Property Description As String Implements ISecurityPolicy.Description
		Get
			Return Me.m_Description
		End Get
	End Property

	Public ReadOnly Property Group As IGroup Implements ISecurityPolicy.Group
		Get
			Return Me.m_ixFMSGroup
		End Get
	End Property

	Public ReadOnly Property GroupIds As String Implements ISecurityPolicy.GroupIds
		Get
			Return Me.m_GroupIds
		End Get
	End Property

	''' <summary>
	''' Shared sentinel with id -1, no rights, level 9999 and the empty group. Its GroupIds
	''' therefore starts as "-1,".
	''' </summary>
	Public Shared ReadOnly Empty As ISecurityPolicy = New SecurityPolicy(-1, "", False, False, 9999, "", SecurityGroup.Empty)

	Public Sub New()
	End Sub

	Public Sub New(ByVal Id As Integer, ByVal ProvidedName As String, ByVal AllowRead As Boolean, ByVal AllowWrite As Boolean, ByVal GroupLevel As Integer, ByVal Description As String, ByVal tixFMSGroup As IGroup)
		Me.m_Id = Id
		Me.m_ProvidedName = ProvidedName
		Me.m_AllowRead = AllowRead
		Me.m_AllowWrite = AllowWrite
		Me.m_GroupLevel = GroupLevel
		Me.m_Description = Description
		Me.m_ixFMSGroup = tixFMSGroup
		' A null group leaves GroupIds as Nothing. A later AddGroupId(5) then still yields "5,",
		' because VB string concatenation treats Nothing as an empty string.
		If tixFMSGroup IsNot Nothing Then
			Me.m_GroupIds = tixFMSGroup.GID.ToString + ","
		End If
	End Sub

	Friend Sub AddGroupId(ByVal id As Integer) Implements ISecurityPolicy.AddGroupId
		' Each id is appended with a trailing comma and duplicates are not checked. A policy built
		' with group 3 followed by AddGroupId(7) holds "3,7,".
		Me.m_GroupIds &= id.ToString + ","
	End Sub

End Class
