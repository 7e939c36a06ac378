Imports Secure.Interface
Imports TORTERIO.XMLStructure

''' <summary>
''' A signed-in user, a row of T_SEC_USER.
''' </summary>
Public Class PlugInUser
    Implements IUser
    Public Property ID As Integer Implements IUser.ID
    Public Property User As String Implements IUser.User
    Public Property Name As String Implements IUser.Name
    Public Property PNR As String Implements IUser.PNR
    Public Property DSTNRZK As String Implements IUser.DSTNRZK
    Public Property EMail As String Implements IUser.EMail
    Public Property Organisation As String Implements IUser.Organisation
    Public Property Benutzerhandbuch As String Implements IUser.Benutzerhandbuch
    Public Property RZ As Boolean Implements IUser.RZ
    Public Property ixFMS As Boolean Implements IUser.ixFMS
    Public Property Tip As Integer Implements IUser.Tip
    Public Property LastLogin As String Implements IUser.LastLogin
    Public Property Group As Integer Implements IUser.Group
    Public Property Page As String Implements IUser.Page
    Public Property Commands As String Implements IUser.Commands
    Public Property Password As String Implements IUser.Password
    Public Property MandantId As Integer? Implements IUser.MandantId
End Class

''' <summary>
''' Security provider of the plug-in layer: the signed-in user with the groups, policies and projects
''' (RKV ids) the database gives that user (T_SEC_*, Database\TORTERIOPlugIn.sql). A member of an
''' Obergruppe (OG..) is an administrator. The user of the last initialised provider is CurrentUser
''' for callers that have no provider at hand.
''' </summary>
Public Class DRARALIOSecurityProvider
    Inherits SecurityProviderBase

    Private Shared s_CurrentUser As IUser
    Private m_DataSource As TORTERIODataSource
    Private m_Login As String

    Public Sub New(ds As TORTERIODataSource)
        Me.New(ds, Environment.UserName)
    End Sub

    Public Sub New(ds As TORTERIODataSource, login As String)
        m_DataSource = ds
        m_Login = login
    End Sub

    Public Shared Shadows ReadOnly Property CurrentUser As IUser
        Get
            Return s_CurrentUser
        End Get
    End Property

    Public Overrides Sub Initialize()
        Dim ds = m_DataSource
        Dim users As DataTable = ds.RunQuery("SELECT ID, LOGIN, NAME, PNR, EMAIL FROM T_SEC_USER WHERE LOGIN = @login", ds.GetNewParameter("@login", m_Login))
        If users.Rows.Count = 0 Then Throw New UnauthorizedAccessException("Unbekannter Benutzer: " & m_Login)
        Dim u As DataRow = users.Rows(0)
        m_UID = CInt(u("ID"))
        m_CurrentUser = New PlugInUser With {.ID = m_UID, .User = u("LOGIN").ToString(), .Name = u("NAME").ToString(),
                                             .PNR = u("PNR").ToString(), .EMail = u("EMAIL").ToString()}
        m_Groups.Clear()
        m_SecPolicies.Clear()
        m_Projects.Clear()
        m_SecPoliciesProjectDependend.Clear()
        m_IsInAdminGroup = False

        Dim uid = ds.GetNewParameter("@uid", m_UID)
        For Each r As DataRow In ds.RunQuery("SELECT g.GID, g.NAME, g.REMARK FROM T_SEC_GROUP g JOIN T_SEC_USERGROUP ug ON ug.GID = g.GID WHERE ug.USER_ID = @uid", uid).Rows
            Dim g As New SecurityGroup(CInt(r("GID")), r("NAME").ToString(), r("REMARK").ToString())
            m_Groups.Add(g.GID, g)
            If g.GroupType = SecurityGroupType.Obergruppe AndAlso Not m_IsInAdminGroup Then
                m_IsInAdminGroup = True
                m_AdminGroupPolicy = New SecurityPolicy(0, "ADMIN", True, True, 0, "", g)
            End If
        Next

        uid = ds.GetNewParameter("@uid", m_UID)
        For Each r As DataRow In ds.RunQuery("SELECT p.ID, p.PROVIDEDNAME, p.ALLOWREAD, p.ALLOWWRITE, p.GROUPLEVEL, p.DESCRIPTION, p.GID FROM T_SEC_POLICY p JOIN T_SEC_USERGROUP ug ON ug.GID = p.GID WHERE ug.USER_ID = @uid", uid).Rows
            m_SecPolicies.Add(CInt(r("ID")), New SecurityPolicy(CInt(r("ID")), r("PROVIDEDNAME").ToString(), CBool(r("ALLOWREAD")), CBool(r("ALLOWWRITE")),
                                                              CInt(r("GROUPLEVEL")), r("DESCRIPTION").ToString(), m_Groups(CInt(r("GID")))))
        Next

        ' A project's value starts with the group that gives the user the project, e.g. "7,".
        uid = ds.GetNewParameter("@uid", m_UID)
        For Each r As DataRow In ds.RunQuery("SELECT RKVID, GID FROM T_SEC_USERPROJECT WHERE USER_ID = @uid", uid).Rows
            m_Projects(r("RKVID").ToString()) = r("GID").ToString() & ","
        Next

        BuildSecPolicesProjectDependend()
        s_CurrentUser = m_CurrentUser
        m_Initialized = True
    End Sub

    ''' <summary>
    ''' The policies of this name from all the user's groups; the project does not narrow them.
    ''' </summary>
    Public Overrides Function GetSecurityPoliciesProjectDependend(ProvidedName As String) As Dictionary(Of Integer, ISecurityPolicy)
        Return GetSecurityPolicies(ProvidedName)
    End Function

End Class

''' <summary>
''' The LROOE customer's provider: the same users, groups and policies.
''' </summary>
Public Class LROOESecurityProvider
    Inherits DRARALIOSecurityProvider

    Public Sub New(ds As TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Public Sub New(ds As TORTERIODataSource, login As String)
        MyBase.New(ds, login)
    End Sub
End Class
