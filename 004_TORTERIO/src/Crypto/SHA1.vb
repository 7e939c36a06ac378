Imports System
Imports System.Security.Cryptography
Imports System.Text

Namespace Crypto
Public Class SHA1
    Private Sub New()
    End Sub

    ''' <summary>
    ''' erzeugt einen SHA1 Hash mittels Windows Crypto-Provider und gibt den Hash Base64-codiert zurück
    ''' </summary>
    ''' <param name="input">Text, von dem ein Hash gebildet werden soll</param>
    ''' <returns>Base64-codierter Hash</returns>
    Public Shared Function SHA1Hash(ByVal input As String) As String
        Return SHA1Hash((New UnicodeEncoding).GetBytes(input))
    End Function

    Public Shared Function SHA1Hash(ByVal input() As Byte) As String
        ' SHA1-Hash errechnen und Base64 String zurückgeben
        Return Convert.ToBase64String(DirectCast(CryptoConfig.CreateFromName("SHA1"), HashAlgorithm).ComputeHash(input))
    End Function   

End Class
End Namespace
