Namespace Parsers
''' <summary>
''' Unlike the numeric parsers, the error text is fixed and cannot be set per instance.
''' </summary>
Public Class DateParser
    Implements IParser

    Public Function Parse(val As Object) As Boolean Implements IParser.Parse

    End Function

    Public ReadOnly Property ErrorText() As String Implements IParser.ErrorText
        Get
            Return "DateError"
        End Get
    End Property

    Public ReadOnly Property AllowNull() As Boolean Implements IParser.AllowNull
        Get

        End Get
    End Property
End Class
End Namespace
