Imports Secure.Interface
Imports Xunit

''' <summary>
''' The rules of SecurityProviderBase. The plug-in layer's provider fills the protected lists from the
''' database; here a test-only subclass fills them directly.
''' </summary>
Public Class SecurityProviderBaseTests

    Private Class TestProvider
        Inherits SecurityProviderBase

        Public Sub New(groups As IGroup(), policies As ISecurityPolicy(), projects As Dictionary(Of String, String), Optional admin As Boolean = False)
            For Each g In groups : m_Groups.Add(g.GID, g) : Next
            For Each p In policies : m_SecPolicies.Add(p.Id, p) : Next
            m_Projects = projects
            m_IsInAdminGroup = admin
            m_AdminGroupPolicy = New SecurityPolicy(0, "ADMIN", True, True, 0, "", SecurityGroup.Empty)
            BuildSecPolicesProjectDependend()
        End Sub

        Public Overrides Sub Initialize()
        End Sub

        Public Overrides Function GetSecurityPoliciesProjectDependend(ProvidedName As String) As Dictionary(Of Integer, ISecurityPolicy)
            Return GetSecurityPolicies(ProvidedName)
        End Function
    End Class

    Private Shared ReadOnly Kontext As New SecurityGroup(1, "KG1A1", "")
    Private Shared ReadOnly Combined As New SecurityGroup(2, "CG1A1", "")

    Private Shared Function Provider(Optional admin As Boolean = False) As TestProvider
        Dim policies As ISecurityPolicy() = {
            New SecurityPolicy(10, "RKV", True, False, 4, "", Kontext),
            New SecurityPolicy(11, "RKV", False, True, 2, "", Kontext),
            New SecurityPolicy(12, "RBZ", True, True, 3, "", Combined),
            New SecurityPolicy(13, "RBZ", True, False, 5, "", Kontext)}
        Dim projects As New Dictionary(Of String, String) From {{"P1", "2,x"}, {"P2", "1,x"}}
        Return New TestProvider({Kontext, Combined}, policies, projects, admin)
    End Function

    <Fact>
    Public Sub InheritedPolicy_OrsRightsAndKeepsLowestLevel()
        Dim pol = Provider().GetInheritedSecPolicy("RKV")
        Assert.True(pol.AllowRead)
        Assert.True(pol.AllowWrite)
        Assert.Equal(2, pol.GroupLevel)
        Dim none = Provider().GetInheritedSecPolicy("UNKNOWN")
        Assert.False(none.AllowRead Or none.AllowWrite)
        Assert.Equal(9999, none.GroupLevel)
    End Sub

    <Fact>
    Public Sub AdminGetsAdminGroupPolicy()
        Dim p = Provider(admin:=True)
        Assert.Equal("ADMIN", p.GetInheritedSecPolicy("RKV").ProvidedName)
        Assert.Equal("ADMIN", p.GetInheritedSecPolicyProjectDependend("RKV", {"P1", "nope"}).ProvidedName)
    End Sub

    <Fact>
    Public Sub ProjectPolicies_FromCombinedGroupOrMergedGroups()
        Dim p = Provider()
        ' P1 belongs to the combined group 2: its RBZ policy is taken as it is, and RKV has no combined entry.
        Dim rbz = p.GetInheritedSecPolicyProjectDependend("RBZ", "P1")
        Assert.Equal(12, rbz.Id)
        Assert.Same(SecurityPolicy.Empty, p.GetInheritedSecPolicyProjectDependend("RKV", "P1"))
        ' P2 has no combined group: all same-named policies are merged.
        Dim rkv = p.GetInheritedSecPolicyProjectDependend("RKV", "P2")
        Assert.True(rkv.AllowRead And rkv.AllowWrite)
        Assert.Equal(2, rkv.GroupLevel)
    End Sub

    <Fact>
    Public Sub ProjectPolicies_SeveralIds_AllOrNothing()
        Dim p = Provider()
        Dim both = p.GetInheritedSecPolicyProjectDependend("RBZ", {"P1", "P2"})
        Assert.True(both.AllowRead And both.AllowWrite)
        Assert.Equal(3, both.GroupLevel)
        Assert.Same(SecurityPolicy.Empty, p.GetInheritedSecPolicyProjectDependend("RBZ", {"P1", "P9"}))
    End Sub

    <Fact>
    Public Sub ProjectPolicies_CombinedGroupIdInsideAnotherIdDoesNotMatch()
        ' Group 12's policy must not link to combined group 2, so project P1 of group 2 falls back to the merged policies.
        Dim twelve As New SecurityGroup(12, "CG1A2", "")
        Dim p As New TestProvider({Combined, twelve}, {New SecurityPolicy(20, "RBZ", True, True, 3, "", twelve), New SecurityPolicy(21, "RKV", True, False, 4, "", Kontext)},
                                  New Dictionary(Of String, String) From {{"P1", "2,x"}})
        Assert.NotEqual(20, p.GetInheritedSecPolicyProjectDependend("RBZ", "P1").Id)
        Assert.True(p.GetInheritedSecPolicyProjectDependend("RKV", "P1").AllowRead)
    End Sub

    <Theory>
    <InlineData("OG00", SecurityGroupType.Obergruppe)>
    <InlineData("KG1A1", SecurityGroupType.Kontext)>
    <InlineData("LG1A1", SecurityGroupType.Lieg)>
    <InlineData("CG1A1", SecurityGroupType.Kombiniert)>
    <InlineData("CG", SecurityGroupType.Unbekannt)>
    <InlineData("XY123", SecurityGroupType.Unbekannt)>
    Public Sub GroupTypeFromNamePrefix(name As String, expected As SecurityGroupType)
        Assert.Equal(expected, New SecurityGroup(1, name, "").GroupType)
    End Sub

End Class
