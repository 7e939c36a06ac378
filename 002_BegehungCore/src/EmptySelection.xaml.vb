'----------------------------------------------------------------
Public Class EmptySelection

End Class
