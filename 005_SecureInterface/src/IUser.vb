''' <summary>
''' The signed-in user: identity, contact and organisation fields, flags, a numeric group, page and
''' command strings, a password and an optional MandantId.
''' </summary>
Public Interface IUser

    Property ID() As Integer
    Property User() As String
    Property Name() As String
    Property PNR() As String
    Property DSTNRZK() As String
    Property EMail() As String
    Property Organisation() As String
    Property Benutzerhandbuch() As String
    Property RZ() As Boolean
    Property ixFMS() As Boolean
    Property Tip() As Integer
    Property LastLogin() As String
    Property Group() As Integer
    Property Page() As String
    Property Commands() As String
    Property Password() As String
    Property MandantId() As Integer?

End Interface
