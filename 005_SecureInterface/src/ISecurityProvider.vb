' The lookups that answer the current user's access rights for an app-specific ProvidedName. Some
' overloads return every matching policy keyed by Id. Others merge them into one policy,
' optionally scoped to one or several RKV project ids. SecPolicesProjectDependend exposes the
' precomputed map, keyed by name and project, that the project overloads read.
Imports Secure.[Interface]

Public Interface ISecurityProvider

    Overloads Function GetSecurityPoliciesProjectDependend(ProvidedName As String, RKVId As String) As Dictionary(Of Integer, ISecurityPolicy)
    Overloads Function GetSecurityPoliciesProjectDependend(ProvidedName As String) As Dictionary(Of Integer, ISecurityPolicy)
    Overloads Function GetInheritedSecPolicyProjectDependend(ProvidedName As String) As ISecurityPolicy
    Overloads Function GetInheritedSecPolicyProjectDependend(ProvidedName As String, RKVId As String) As ISecurityPolicy
    ''' <summary>
    ''' With several RKV ids, the result combines the per-project policies for all of them into one.
    ''' </summary>
    Overloads Function GetInheritedSecPolicyProjectDependend(ProvidedName As String, RKVIds() As String) As ISecurityPolicy

    Function GetSecurityPolicies(ProvidedName As String) As Dictionary(Of Integer, ISecurityPolicy)
    Function GetInheritedSecPolicy(ProvidedName As String) As ISecurityPolicy
    Function GetInheritedSecPolicy(Policies As Dictionary(Of Integer, ISecurityPolicy)) As ISecurityPolicy

    Sub Initialize()

    ReadOnly Property CurrentUser() As IUser
    ReadOnly Property SecPolicesProjectDependend As Dictionary(Of String, ISecurityPolicy)

End Interface
