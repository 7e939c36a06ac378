''' <summary>
''' Interface for implementation of custom key-value pairs.
''' </summary>
Public Interface IKeyValue

    ''' <summary>
    ''' Gets the key.
    ''' </summary>
    ''' <value>The key.</value>
    Function GetKey() As Object

    ''' <summary>
    ''' Gets or sets the name.
    ''' </summary>
    Property Name() As String

End Interface
