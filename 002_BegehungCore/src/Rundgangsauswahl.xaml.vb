''' <summary>
''' Declares an empty class Rundgangsauswahl with no members or behavior.
''' </summary>
Public Class Rundgangsauswahl

End Class
