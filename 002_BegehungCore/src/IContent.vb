''' <summary>
''' Exposes a single settable RundgangBase element through one property.
''' </summary>
Public Interface IContent

	Property Element() As RundgangBase

End Interface
