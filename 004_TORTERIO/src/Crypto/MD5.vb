Imports System.Security.Cryptography
Imports System.Text

Namespace Crypto
    ''' <summary>
    ''' MD5 (Message Digest) Erstellung von Hash-Werten zur Authentifizierung
    ''' von Informationen oder zum Signieren von Daten.
    ''' </summary>
    Public Class MD5

#Region "New"

        ''' <summary>
        ''' Private constructor: the class only has shared members.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Erstellt einen Hash-Wert aus einem Text.
        ''' Shared Methode.
        ''' </summary>
        ''' <param name="input">Text, aus dem der Hashwert erstellt wird.</param>
        ''' <returns>Hash-Wert als Base64-kodierte Zeichenfolge.</returns>
        Public Shared Function MD5Hash(ByVal input As String) As String
            ' UnicodeEncoding is UTF-16LE, so the hash differs from an MD5 of the UTF-8 bytes of
            ' the same text. Null input throws.
            Return MD5Hash(New UnicodeEncoding().GetBytes(input))
        End Function

        ''' <summary>
        ''' Erstellung eines Hash-Wertes aus einem Byte-Array
        ''' Shared Methode
        ''' </summary>
        ''' <param name="input">Byte-Array, aus dem der Hash-Wert erstellt wird.</param>
        ''' <returns>Hash-Wert als Base64-kodierte Zeichenfolge.</returns>
        Public Shared Function MD5Hash(ByVal input As Byte()) As String
            ' The 16-byte digest always becomes 24 Base64 characters, ending in "==".
            Return Convert.ToBase64String(DirectCast(CryptoConfig.CreateFromName("MD5"), System.Security.Cryptography.HashAlgorithm).ComputeHash(input))
        End Function

#End Region

    End Class
End Namespace
