''' <summary>
''' The kinds a security group can have; BuildSecPolicesProjectDependend singles out only Kombiniert
''' groups.
''' </summary>
Public Enum SecurityGroupType
    Kontext
    Lieg
    Kombiniert
    Obergruppe
    Unbekannt
End Enum
