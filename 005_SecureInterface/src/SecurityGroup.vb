''' <summary>
''' Holds a group's numeric id, name and remark, and derives the group's type from the two-letter
''' prefix of its name. The shared Empty instance with id -1 marks the absence of a group.
''' </summary>
Public Class SecurityGroup
	Implements IGroup

	Public Shared ReadOnly Empty As New SecurityGroup(-1, "(leer)", "(leer)")
	Private m_Id As Integer
	Private m_Name As String
	Private m_Comment As String

	Public Sub New()
	End Sub

	Public Sub New(ByVal Id As Integer, ByVal Name As String, ByVal Remark As String)
		m_Id = Id
		m_Name = Name
		m_Comment = Remark
	End Sub
	Public Overridable Property GID As Integer Implements IGroup.GID
		Get
			Return m_Id
		End Get
		Set
			m_Id = Value
		End Set
	End Property

	Public Overridable Property Name As String Implements IGroup.Name
		Get
			Return m_Name
		End Get
		Set
			m_Name = Value
		End Set
	End Property

	Public Overridable Property Remark As String Implements IGroup.Remark
		Get
			Return m_Comment
		End Get
		Set
			m_Comment = Value
		End Set
	End Property

	Public ReadOnly Property GroupType As SecurityGroupType Implements IGroup.GroupType
		Get
			'OG00 -> Obergruppe
			'KG1A1 -> Kontext-Gruppe
			'LG1A1 -> Lieg-gruppe
			'CG1A1 -> Kombinierte-Gruppe
			If Name <> String.Empty AndAlso Name.Length > 2 Then
				' Only names longer than two characters get here. The prefix alone picks the type,
				' so "KG1A1" gives Kontext, while "KG" itself, a null name or an unknown prefix
				' falls through to Unbekannt.
				Select Case Name.Substring(0, 2)
					Case "OG"
						Return SecurityGroupType.Obergruppe
					Case "KG"
						Return SecurityGroupType.Kontext
					Case "LG"
						Return SecurityGroupType.Lieg
					Case "CG"
						Return SecurityGroupType.Kombiniert
				End Select
			End If
			Return SecurityGroupType.Unbekannt
		End Get
	End Property
End Class
