' Checks whether a value can be read as a Double under the current culture, returning only True or
' False alongside a configurable error text. Empty values are accepted unless AllowNull was set
' False through the two-argument constructor.
Namespace Parsers
Public Class DoubleParser
    Implements IParser

    Private m_ErrorText As String = "Keine gültige Kommazahl!"
    Private m_AllowNull As Boolean = True

    Sub New()

    End Sub

    Sub New(ErrText As String)
        m_ErrorText = ErrText
        m_AllowNull = True
    End Sub

    Sub New(ErrText As String, AllowNull As Boolean)
        m_ErrorText = ErrText
        m_AllowNull = AllowNull
    End Sub

    Public Function Parse(val As Object) As Boolean Implements IParser.Parse
        Try
            ' With AllowNull False, an empty or Nothing value falls through to Double.Parse, which
            ' throws, so the Catch returns False.
            If val Is Nothing OrElse val.ToString = String.Empty Then
                If m_AllowNull Then Return True
            End If
            Double.Parse(val)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public ReadOnly Property ErrorText() As String Implements IParser.ErrorText
        Get
            Return m_ErrorText
        End Get
    End Property

    Public ReadOnly Property AllowNull() As Boolean Implements IParser.AllowNull
        Get
            Return m_AllowNull
        End Get
    End Property

End Class
End Namespace
