Public Class cPlkPos
	''' <summary>
	''' These are shared fields, not constants, so a change at runtime affects all users.
	''' </summary>
	Public Shared noPlk As String = "Kein Plankopf"
    Public Shared U As String = "Unten"
    Public Shared O As String = "Oben"

End Class
