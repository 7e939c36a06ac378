Namespace Parsers
''' <summary>
''' Unlike the numeric parsers, the error text is fixed and cannot be set per instance.
''' </summary>
Public Class DateParser
    Implements IParser

    Public Function Parse(val As Object) As Boolean Implements IParser.Parse
        ' Same scheme as IntParser: a value that Date.Parse (current culture) rejects gives False;
        ' empty values follow AllowNull.
        Try
            If val Is Nothing OrElse val.ToString = String.Empty Then Return AllowNull
            Date.Parse(val.ToString)
        Catch ex As Exception
            Return False
        End Try
        Return True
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
