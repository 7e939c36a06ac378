Namespace Parsers
Public Interface IParser
    Function Parse(ByVal val As Object) As Boolean
    ReadOnly Property ErrorText() As String
    ReadOnly Property AllowNull() As Boolean
End Interface
End Namespace
