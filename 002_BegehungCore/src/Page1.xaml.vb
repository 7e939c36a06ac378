''' <summary>
''' Declares a page class with no members of its own, adding no behavior.
''' </summary>
Class Page1

End Class
