''' <summary>
''' A security group with a numeric GID, a name, a remark and a read-only SecurityGroupType.
''' </summary>
Public Interface IGroup
    Property GID() As Integer
    Property Name() As String
    Property Remark() As String
    ReadOnly Property GroupType() As SecurityGroupType
End Interface
