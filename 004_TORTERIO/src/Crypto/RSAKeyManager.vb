Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports TORTERIO.Crypto

Namespace Crypto
''' <summary>
''' Verwaltet allgemeine RSA Funktionen
''' </summary>
Friend Class RSAKeyManager

    ''' <summary>
    ''' Öffentlichen RSA-Schlüssel aus Datei oder reinem String holen
    ''' </summary>
    ''' <param name="rsaKeyOrFileName">XML-String oder kompletter Dateiname</param>
    ''' <returns>gefilterter XML-String</returns>
    Friend Shared Function GetKey(ByVal rsaKeyOrFileName As String) As String
        Return GetKey(rsaKeyOrFileName, "", False)
    End Function


    ''' <summary>
    ''' Öffentlichen oder privaten RSA-Schlüssel aus Datei oder reinem String holen
    ''' </summary>
    ''' <param name="rsaKeyOrFileName">XML-String oder kompletter Dateiname</param>
    ''' <param name="isPrivateKey">getrennte Behandlung private/privater Key</param>
    ''' <returns>gefilterter XML-String</returns>
    Friend Shared Function GetKey(ByVal rsaKeyOrFileName As String, ByVal isPrivateKey As Boolean) As String
        Return GetKey(rsaKeyOrFileName, "", isPrivateKey)
    End Function

    ''' <summary>
    ''' Öffentlichen oder privaten RSA-Schlüssel als String aus einer Datei oder einem String holen
    ''' </summary>
    ''' <param name="rsaKeyOrFileName">XML-String oder kompletter Dateiname</param>
    ''' <param name="privateKeyPassword">Passwort, mit dem der private Key verschlüsselt ist</param>
    ''' <returns>Inhalt des Keys als string</returns>
    Friend Shared Function GetKey(ByVal rsaKeyOrFileName As String, ByVal privateKeyPassword As String) As String
        Return GetKey(rsaKeyOrFileName, privateKeyPassword, False)
    End Function

    ''' <summary>
    ''' Öffentlichen oder privaten RSA-Schlüssel als String aus einer Datei oder einem String holen
    ''' </summary>
    ''' <param name="rsaKeyOrFileName">XML-String oder kompletter Dateiname</param>
    ''' <param name="privateKeyPassword">Passwort, mit dem der private Key verschlüsselt ist</param>
    ''' <param name="isPrivateKey">getrennte Behandlung private/privater Key</param>
    ''' <returns>Inhalt des Keys als string</returns>
    Friend Shared Function GetKey(ByVal rsaKeyOrFileName As String, ByVal privateKeyPassword As String, ByVal isPrivateKey As Boolean) As String
        Dim sr As StreamReader
        Dim rsaKey As String

        ' entweder als Dateiname oder als String übergeben
        If rsaKeyOrFileName.Contains("<RSAKeyValue>") Then
            rsaKey = rsaKeyOrFileName
        Else
            If Not File.Exists(rsaKeyOrFileName) Then Return Nothing
            sr = New StreamReader(rsaKeyOrFileName)
            rsaKey = sr.ReadToEnd
            sr.Close()
        End If

        ' ggf. Key entschlüsseln
        If Not String.IsNullOrEmpty(privateKeyPassword) Then
            Try
                rsaKey = AESCrypto.DecryptByPassword(rsaKey, privateKeyPassword, "Dornelin.Crypto")
            Catch
                Return Nothing
            End Try
        End If


        ' Key testen
        If rsaKey Is Nothing OrElse Not rsaKey.Contains("<RSAKeyValue>") Then Return Nothing
        If isPrivateKey Then
            ' private Key testen
            If Not rsaKey.Contains("<P>") OrElse Not rsaKey.Contains("<InverseQ>") Then Return Nothing
        End If
        Return rsaKey

    End Function

    Friend Shared Function GetRSACsp(ByVal rsaKeyOrFileName As String, ByVal privateKeyPassword As String, ByVal isPrivateKey As Boolean) As RSACryptoServiceProvider

        ' entweder als Dateiname oder als String übergeben

        Dim rsaKey As String = GetKey(rsaKeyOrFileName, privateKeyPassword, isPrivateKey)
        If String.IsNullOrEmpty(rsaKey) Then Return Nothing

        Dim RSAcsp As RSACryptoServiceProvider = Nothing
        Try
            RSAcsp = New RSACryptoServiceProvider
            RSAcsp.FromXmlString(rsaKey)
        Catch
            If RSAcsp IsNot Nothing Then RSAcsp.Clear()
            Return Nothing
        End Try

        If isPrivateKey AndAlso RSAcsp.PublicOnly Then
            RSAcsp.Clear()
            Return Nothing
        Else
            Return RSAcsp
        End If

    End Function

End Class
End Namespace
