''' <summary>
''' Abstract base letting derived view models raise a shared ElementSaved event through
''' RaiseElementSaved.
''' </summary>
Public MustInherit Class BaseViewModel
    Public Event ElementSaved()

    Protected Sub RaiseElementSaved()
        RaiseEvent ElementSaved()
    End Sub

End Class
