' A read-only view of one access rule: a read/write grant and a group level, scoped to a
' ProvidedName and tied to a group and its comma-separated group-id list.
Imports Secure.[Interface]

Public Interface ISecurityPolicy

    ReadOnly Property Id() As Integer
    ReadOnly Property ProvidedName() As String
    ReadOnly Property AllowRead() As Boolean
    ReadOnly Property AllowWrite() As Boolean
    ReadOnly Property GroupLevel() As Integer
    ReadOnly Property Description() As String
    ReadOnly Property Group() As IGroup
    ReadOnly Property GroupIds As String

    Sub AddGroupId(id As Integer)

End Interface
