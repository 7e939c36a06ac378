''' <summary>
''' Holds the current user's groups, projects and policies, which a subclass loads in Initialize,
''' and answers access questions from them. Policies are merged by OR-ing read and write and keeping
''' the lowest GroupLevel. If m_IsInAdminGroup is set, every inherited lookup returns
''' m_AdminGroupPolicy instead. BuildSecPolicesProjectDependend fills m_SecPoliciesProjectDependend
''' under keys of the form "ProvidedName;projectKey", and the RKVId overloads only read that map. So
''' it must run after m_Groups, m_Projects and m_SecPolicies are filled.
''' </summary>
Public MustInherit Class SecurityProviderBase
    Implements ISecurityProvider

    Protected m_Groups As Dictionary(Of Integer, IGroup)
    ''' <summary>
    ''' Each value must start with a group GID followed by a comma; BuildSecPolicesProjectDependend
    ''' matches on that prefix.
    ''' </summary>
    Protected m_Projects As Dictionary(Of String, String)
    Protected m_SecPolicies As Dictionary(Of Integer, ISecurityPolicy)
    ''' <summary>
    ''' Keys are ProvidedName &amp; ";" &amp; project key, for example "Cmd;X" for ProvidedName
    ''' "Cmd" and project "X".
    ''' </summary>
    Protected m_SecPoliciesProjectDependend As Dictionary(Of String, ISecurityPolicy)
    Protected m_CurrentUser As IUser

    Protected m_IsInAdminGroup As Boolean
    Protected m_AdminGroupPolicy As ISecurityPolicy
    Protected m_UID As Integer
    Protected m_HasErrors As Boolean
    Protected m_Initialized As Boolean

    Public MustOverride Sub Initialize() Implements ISecurityProvider.Initialize

    ''' <summary>
    ''' All collections start empty, so lookups made before Initialize see no policies rather than
    ''' Nothing; m_CurrentUser stays Nothing.
    ''' </summary>
    Protected Sub New()
        m_Groups = New Dictionary(Of Integer, IGroup)
        m_Projects = New Dictionary(Of String, String)()
        m_SecPolicies = New Dictionary(Of Integer, ISecurityPolicy)()
        m_SecPoliciesProjectDependend = New Dictionary(Of String, ISecurityPolicy)
        m_UID = -1
        m_HasErrors = False
        m_Initialized = False
    End Sub

    Public ReadOnly Property CurrentUser As IUser Implements ISecurityProvider.CurrentUser
        Get
            Return m_CurrentUser
        End Get
    End Property

    Public ReadOnly Property SecPolicesProjectDependend As Dictionary(Of String, ISecurityPolicy) Implements ISecurityProvider.SecPolicesProjectDependend
        Get
            Return m_SecPoliciesProjectDependend
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets write flag whether a security inquiry has been executed.
    ''' </summary>
    Friend Property IsInitialized As Boolean
        Get
            Return m_Initialized
        End Get
        Set(value As Boolean)
            m_Initialized = value
        End Set
    End Property

    ''' <summary>
    ''' returns all policies of the given param although if inherited from different groups of current user.
    ''' </summary>
    ''' <param name="ProvidedName">specifies the app specific name of e.g. RBZ, RKV, command, etc.</param>
    Public Overloads Function GetSecurityPoliciesProjectDependend(ProvidedName As String, RKVId As String) As Dictionary(Of Integer, ISecurityPolicy) Implements ISecurityProvider.GetSecurityPoliciesProjectDependend
        ' Collects the m_SecPolicies entries whose ProvidedName equals the argument, re-keyed by
        ' their Id. A repeated Id makes Add throw, and the method then returns Nothing.
        Dim secPolicies As Dictionary(Of Integer, ISecurityPolicy)

        Try
            secPolicies = New Dictionary(Of Integer, ISecurityPolicy)

            For Each secpol As ISecurityPolicy In m_SecPolicies.Values
                If secpol.ProvidedName = ProvidedName Then
                    secPolicies.Add(secpol.Id, secpol)
                End If
            Next

            Return secPolicies

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Overridable Overloads Function GetSecurityPoliciesProjectDependend(ProvidedName As String) As Dictionary(Of Integer, ISecurityPolicy) Implements ISecurityProvider.GetSecurityPoliciesProjectDependend
        ' A subclass must override this overload; the single-argument
        ' GetInheritedSecPolicyProjectDependend calls it and otherwise throws.
        Throw New NotImplementedException("Function will not implemented here. References to current document will be required.")
    End Function

    ''' <summary>
    ''' returns the inherited policy of the given param with respect to RKVId.
    ''' </summary>
    ''' <param name="ProvidedName">specifies the app specific name of e.g. RBZ, RKV, command, etc.</param>
    ''' <returns>the inherited policy taking account of the current document.</returns>
    Public Function GetInheritedSecPolicyProjectDependend(ProvidedName As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend
        If m_IsInAdminGroup Then Return m_AdminGroupPolicy

        ' This is an Overridable call, so it reaches the subclass version.
        Dim secPolicies As Dictionary(Of Integer, ISecurityPolicy) = GetSecurityPoliciesProjectDependend(ProvidedName)
        Return GetInheritedSecPolicy(secPolicies)
    End Function

    Public Function GetInheritedSecPolicyProjectDependend(ProvidedName As String, RKVId As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend
        If m_IsInAdminGroup Then Return m_AdminGroupPolicy
        Dim secPol As ISecurityPolicy = Nothing
        Try
            ' Only the precomputed map is consulted. A missing "ProvidedName;RKVId" key gives
            ' SecurityPolicy.Empty, never Nothing.
            If m_SecPoliciesProjectDependend.ContainsKey(ProvidedName & ";" & RKVId) Then
                secPol = m_SecPoliciesProjectDependend(ProvidedName & ";" & RKVId)
            End If
        Catch ex As Exception
            secPol = Nothing
        End Try
        If Not secPol Is Nothing Then
            Return secPol
        Else
            Return SecurityPolicy.Empty
        End If

    End Function

    ''' <summary>
    ''' The result is all-or-nothing across the ids: one id without an entry makes the result
    ''' SecurityPolicy.Empty. Example: A (read, level 3) and B (write, level 5) give read and write
    ''' at level 3. If RKVIds is Nothing the result is Empty. An empty array gives a policy with no
    ''' rights and level 9999999.
    ''' </summary>
    Public Function GetInheritedSecPolicyProjectDependend(ProvidedName As String, RKVIds() As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend

        If m_IsInAdminGroup Then Return m_AdminGroupPolicy
        Dim secPol As ISecurityPolicy = Nothing
        Try
            Dim allowRead As Boolean = False
            Dim allowWrite As Boolean = False
            Dim minGroupLevel As Integer = 9999999

            If Not RKVIds Is Nothing Then
                For Each RKVId As String In RKVIds
                    If m_SecPoliciesProjectDependend.ContainsKey(ProvidedName & ";" & RKVId) Then
                        secPol = m_SecPoliciesProjectDependend(ProvidedName & ";" & RKVId)
                        allowRead = allowRead Or secPol.AllowRead
                        allowWrite = allowWrite Or secPol.AllowWrite
                        If minGroupLevel > secPol.GroupLevel Then minGroupLevel = secPol.GroupLevel
                    Else
                        allowRead = False
                        allowWrite = False
                        ' Integer.MaxValue marks a missing entry; the check after the loop turns
                        ' it into SecurityPolicy.Empty.
                        minGroupLevel = Integer.MaxValue
                        Exit For
                    End If
                Next
                If minGroupLevel = Integer.MaxValue Then
                    secPol = SecurityPolicy.Empty
                Else
                    ' The merged policy has Id -1 and a placeholder group with GID -1.
                    secPol = New SecurityPolicy(-1, ProvidedName, allowRead, allowWrite, minGroupLevel, "", New SecurityGroup(-1, "", ""))
                End If
            End If
        Catch ex As Exception
            secPol = Nothing
        End Try
        If Not secPol Is Nothing Then
            Return secPol
        Else
            Return SecurityPolicy.Empty
        End If

    End Function

    ''' <summary>
    ''' returns all policies of the given param although if inherited from different groups of current user.
    ''' </summary>
    ''' <param name="ProvidedName">specifies the app specific name of e.g. RBZ, RKV, command, etc.</param>
    Public Function GetSecurityPolicies(ProvidedName As String) As Dictionary(Of Integer, ISecurityPolicy) Implements ISecurityProvider.GetSecurityPolicies
        ' Same filtering as the two-argument GetSecurityPoliciesProjectDependend. A duplicate Id
        ' yields Nothing, which GetInheritedSecPolicy then turns into Nothing as well.
        Dim secPolicies As Dictionary(Of Integer, ISecurityPolicy)

        Try
            secPolicies = New Dictionary(Of Integer, ISecurityPolicy)

            For Each secpol As ISecurityPolicy In m_SecPolicies.Values
                If secpol.ProvidedName = ProvidedName Then
                    secPolicies.Add(secpol.Id, secpol)
                End If
            Next

            Return secPolicies

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' returns the inherited policy of the given param.
    ''' </summary>
    ''' <param name="ProvidedName">specifies the app specific name of e.g. RBZ, RKV, command, etc.</param>
    ''' <returns>the inherited policy.</returns>
    Public Function GetInheritedSecPolicy(ProvidedName As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicy
        If m_IsInAdminGroup Then Return m_AdminGroupPolicy

        Dim secPolicies As Dictionary(Of Integer, ISecurityPolicy) = GetSecurityPolicies(ProvidedName)
        Return GetInheritedSecPolicy(secPolicies)

    End Function

    ''' <summary>
    ''' Folds the given policies into one: read or write is allowed if any policy allows it, and the
    ''' level is the smallest seen. Example: a read policy at level 4 and a write policy at level 2
    ''' give read and write at level 2. An empty dictionary gives no rights at level 9999. Nothing
    ''' as input throws inside the Try and returns Nothing.
    ''' </summary>
    Public Function GetInheritedSecPolicy(Policies As Dictionary(Of Integer, ISecurityPolicy)) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicy
        Try
            If m_IsInAdminGroup Then Return m_AdminGroupPolicy

            Dim allowRead As Boolean = False
            Dim allowWrite As Boolean = False
            Dim minGroupLevel As Integer = 9999

            For Each secPol As ISecurityPolicy In Policies.Values
                allowRead = secPol.AllowRead Or allowRead
                allowWrite = secPol.AllowWrite Or allowWrite
                If minGroupLevel > secPol.GroupLevel Then
                    minGroupLevel = secPol.GroupLevel
                End If
            Next

            ' The result has Id -1, an empty ProvidedName and SecurityGroup.Empty, so callers
            ' should use only its flags and level.
            Return New SecurityPolicy(-1, "", allowRead, allowWrite, minGroupLevel, "", SecurityGroup.Empty)

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fills m_SecPoliciesProjectDependend for every policy name and project. Where a Kombiniert
    ''' group links the name to the project, that group's policy is used. Otherwise the name's
    ''' merged policy is used. The map is not cleared first, so a second call merges into the
    ''' existing entries.
    ''' </summary>
    Protected Sub BuildSecPolicesProjectDependend()
        If Not m_Projects Is Nothing AndAlso Not m_SecPolicies Is Nothing Then
            'get list of all combined groups
            Dim GroupsCombined As IEnumerable(Of IGroup) =
                From group In m_Groups.Values
                Where group.GroupType = SecurityGroupType.Kombiniert

            'By policy and inside the policy by group pick the first policy, preferring those with write access.
            Dim secPolicyAdvancedMaxReadWritePrivileges As IEnumerable(Of ISecurityPolicy) =
                From secpol In m_SecPolicies.Values
                Group secpol By secpol.ProvidedName
                Into Group
                Select Group.OrderByDescending(Function(sp) sp.AllowWrite).First()

            'By policy and inside the policy by group get the groups the current user is obligated to be a member of (1st or 2nd level) 
            Dim secPolicyGroupsCurrentUser =
                From secpol In secPolicyAdvancedMaxReadWritePrivileges
                From Group In GroupsCombined
                Where ("," & secpol.GroupIds).IndexOf("," & Group.GID & ",") >= 0
                Select secpol, Group

            'Then get the current user's rkvs or bzvs
            Dim secPoliciesCurrentUser =
                From projectKey In m_Projects.Keys
                From secpol In secPolicyGroupsCurrentUser
                Where m_Projects(projectKey).IndexOf(secpol.Group.GID & ",") = 0
                Select projectKey, secpol.secpol, projKeyCombined = secpol.secpol.ProvidedName & ";" & projectKey

            ' A repeated "ProvidedName;project" key would make ToDictionary throw out of this
            ' method.
            Dim OrderedSecPolicies =
                secPoliciesCurrentUser.ToDictionary(Function(elem) elem.projKeyCombined)

            ' These are the projects that received at least one combined-group policy. Names
            ' missing for them get no entry below, so lookups for them return Empty.
            Dim currentProjects As New HashSet(Of String)
            ' Enumerating secPoliciesCurrentUser again re-runs the deferred query chain.
            For Each entry In secPoliciesCurrentUser
                If Not currentProjects.Contains(entry.projectKey) Then
                    currentProjects.Add(entry.projectKey)
                End If
            Next

            'complete missing rkv/bzv-dependend policy login for admins and liegs and inserts this information into rkvDependendPolicies
            'or handles if the inserted information is incomplete or invalid.
            For Each secPolicy As ISecurityPolicy In m_SecPolicies.Values
                For Each rkvKey In m_Projects.Keys
                    Dim policyKey As String = secPolicy.ProvidedName & ";" & rkvKey
                    If OrderedSecPolicies.ContainsKey(policyKey) Then
                        If m_SecPoliciesProjectDependend.ContainsKey(policyKey) Then
                            ' Here an existing entry is replaced only when its GroupLevel is
                            ' lower, so the higher level wins. The stored value is the same for
                            ' every policy sharing the name, so repeated passes change nothing.
                            If m_SecPoliciesProjectDependend(policyKey).GroupLevel _
                            < OrderedSecPolicies(policyKey).secpol.GroupLevel Then
                                m_SecPoliciesProjectDependend(policyKey) = OrderedSecPolicies(policyKey).secpol
                            End If
                        Else
                            m_SecPoliciesProjectDependend.Add(policyKey, OrderedSecPolicies(policyKey).secpol)
                        End If
                    ElseIf Not currentProjects.Contains(rkvKey) Then
                        If Not m_SecPoliciesProjectDependend.ContainsKey(policyKey) Then
                            ' The first pass for a name and project stores the merge of all
                            ' m_SecPolicies entries with that name.
                            Dim inheritedSecPolicy As ISecurityPolicy = InternalInheritedSecPolicyProjectDependend(secPolicy.ProvidedName, rkvKey)
                            m_SecPoliciesProjectDependend.Add(policyKey, inheritedSecPolicy)
                        Else
                            Dim existingPolicy As ISecurityPolicy = m_SecPoliciesProjectDependend(policyKey)

                            ' Later passes OR in each policy of the same name again and keep the
                            ' lower level. Apart from entries left by an earlier call, this
                            ' reproduces the inherited merge.
                            Dim write As Boolean = existingPolicy.AllowWrite Or secPolicy.AllowWrite
                            Dim read As Boolean = existingPolicy.AllowRead Or secPolicy.AllowRead
                            ' IIf evaluates both branches and returns Object, hence the CInt.
                            ' Example: an existing level of 5 and a policy level of 3 give 3.
                            Dim groupLevel As Integer = CInt(IIf(existingPolicy.GroupLevel > secPolicy.GroupLevel, secPolicy.GroupLevel, existingPolicy.GroupLevel))

                            ' The Id, name, description and group come from the existing entry;
                            ' only the rights and the level change.
                            Dim combinedPolicy As New SecurityPolicy(existingPolicy.Id, existingPolicy.ProvidedName, read, write, groupLevel, existingPolicy.Description, existingPolicy.Group)

                            m_SecPoliciesProjectDependend(policyKey) = combinedPolicy

                        End If
                    End If
                Next
            Next

        End If
    End Sub

    Protected Function InternalInheritedSecPolicyProjectDependend(ProvidedName As String, RKVId As String) As ISecurityPolicy
        ' Underscores in the project key become hyphens before the lookup, so "A_1" is passed as
        ' "A-1". The resulting policies are then merged by GetInheritedSecPolicy.
        Dim secPolicies As Dictionary(Of Integer, ISecurityPolicy) = GetSecurityPoliciesProjectDependend(ProvidedName, RKVId.Replace("_", "-"))
        Return GetInheritedSecPolicy(secPolicies)
    End Function

End Class
