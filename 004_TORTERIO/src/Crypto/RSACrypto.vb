Imports System
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security

Namespace Crypto
''' <summary>
''' dient der Verschlüsselung von Daten mittels asymmetrischen RSA-Verfahren
'''
''' Diese sind für eine vollwertige Anwendung bedingt geeignet, da bei RSA die Datenmenge, die mit adäquater Effizienz
''' verschlüsselt werden kann, in Abhängigkeit von der verwendeten Schlüssellänge steht. Für beispielsweise einen 512
''' bit RSA Schlüssel beträgt die Datenmenge, die problemlos verschlüsselt und entschlüsselt werden kann, maximal 64 - 22 = 42 Bytes.
''' </summary>
Public Class RSACrypto
    Inherits RSABase

    ''' <summary>
    ''' erzeugt eine Instanz dieser Klasse
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' erzeugt eine Instanz dieser Klasse mit gleichzeitigem Eintragen eines öffentlichen oder privaten RSA-Schlüssels.
    ''' </summary>
    ''' <param name="rsaKeyOrFileName">XML-String oder kompletter Dateiname</param>
    Public Sub New(ByVal rsaKeyOrFileName As String)
        MyBase.New(rsaKeyOrFileName)
    End Sub

    ''' <summary>
    ''' erzeugt eine Instanz dieser Klasse mit gleichzeitigem Eintragen eines privaten verschlüsselten RSA-Schlüssels.
    ''' </summary>
    ''' <param name="rsaKeyOrFileName">XML-String oder kompletter Dateiname</param>
    ''' <param name="privateKeyPassword">Passwort für den verschlüsselten privaten Key</param>
    Public Sub New(ByVal rsaKeyOrFileName As String, ByVal privateKeyPassword As String)
        MyBase.New(rsaKeyOrFileName, privateKeyPassword)
    End Sub

    ''' <summary>
    ''' verschlüsselt den übergebenen Text (typisch: shared key des Symm-Verfahrens) mit dem bereitgestellten öffentlichen Schlüssel.
    ''' </summary>
    ''' <param name="data">zu verschlüsselnder Text</param>
    ''' <param name="rsaKeyOrFileName">XML-String oder kompletter Dateiname</param>
    ''' <returns>verschlüsselte Daten, Base64-codiert</returns>
    ''' <remarks>wirft eine Exception, wenn der bereitgestellte Schlüssel keinen öffentlichen Teil enthält</remarks>
    Public Shared Function Encrypt(ByVal data As String, ByVal rsaKeyOrFileName As String) As String
        ' Daten parameter check
        If data Is Nothing Then
            Throw New ArgumentNullException("data", "Data darf nicht NULL sein")
        End If

        ' asymmetrischer Krypto-Provider (Instanz holen)
        Using RSAcsp As RSACryptoServiceProvider = RSAKeyManager.GetRSACsp(rsaKeyOrFileName, "", False)
            If RSAcsp Is Nothing Then Throw New Exception("Kein gültiger Schlüssel vorhanden.")

            ' verschlüsseln
            Return Encrypt(data, RSAcsp)
        End Using

    End Function

    ''' <summary>
    ''' Entschlüsselt den übergebenen Text mit dem mit einem Passwort verschlüsselten Schlüssel.
    ''' </summary>
    ''' <param name="cipherData">zu entschlüsselner Text</param>
    ''' <param name="rsaKeyOrFileName">XML-String oder kompletter Dateiname</param>
    ''' <param name="privateKeyPassword">Passwort, mit dem der private Key verschlüsselt ist</param>
    ''' <returns>entschlüsselte Daten</returns>
    ''' <remarks>wirft eine Exception, wenn der bereitgestellte Schlüssel keinen privaten Teil enthält or no valid padding of decrypted data</remarks>
    Public Shared Function Decrypt(ByVal cipherData As String, ByVal rsaKeyOrFileName As String, ByVal privateKeyPassword As String) As String

        ' asymmetrischer Krypto-Provider (Instanz holen)
        Using RSAcsp As RSACryptoServiceProvider = RSAKeyManager.GetRSACsp(rsaKeyOrFileName, privateKeyPassword, True)

            ' entschlüsseln
            Return Decrypt(cipherData, RSAcsp)
        End Using

    End Function

    ''' <summary>
    ''' verschlüsselt den übergebenen Text (typisch: shared key des Symm-Verfahrens) mit dem bereitgestellten öffentlichen Schlüssel (Instanzmethode).
    ''' </summary>
    ''' <param name="data">zu verschlüsselnder Text</param>
    ''' <returns>verschlüsselte Daten, Base64-codiert</returns>
    ''' <remarks>wirft eine Exception, wenn der bereitgestellte Schlüssel keinen öffentlichen Teil enthält</remarks>
    Public Function Encrypt(ByVal data As String) As String
        ' Daten parameter check
        If data Is Nothing Then
            Throw New ArgumentNullException("data", "Data darf nicht NULL sein")
        End If

        ' verschlüsseln
        Return Encrypt(data, InstanceRSAcsp)

    End Function


    ''' <summary>
    ''' Entschlüsselt den übergebenen Text mit dem bereitgestellten geheimen Schlüssel (Instanzmethode).
    ''' </summary>
    ''' <param name="cipherData">zu entschlüsselner Text</param>
    ''' <returns>entschlüsselte Daten</returns>
    ''' <remarks>wirft eine Exception, wenn der bereitgestellte Schlüssel keinen privaten Teil enthält or no valid padding of decrypted data</remarks>
    Public Function Decrypt(ByVal cipherData As String) As String

        ' entschlüsseln
        Return Decrypt(cipherData, InstanceRSAcsp)

    End Function

    ''' <summary>
    ''' verschlüsselt den übergebenen Text (typisch: shared key des Symm-Verfahrens) mit dem bereitgestellten RSA-Provider.
    ''' 
    ''' </summary>
    ''' <param name="data">zu verschlüsselnder Text</param>
    ''' <param name="RSAcsp">RSACryptoServiceProvider bzw. Instanzvariable eines RSACryptoServiceProviders</param>
    ''' <returns>verschlüsselte Daten, Base64-codiert</returns>
    ''' <remarks>wirft eine Exception, wenn der bereitgestellte Provider keinen öffentlichen Teil enthält</remarks>
    Friend Shared Function Encrypt(ByVal data As String, ByVal RSAcsp As RSACryptoServiceProvider) As String

        ' Daten parameter check
        If data Is Nothing Then
            Throw New ArgumentNullException("data", "Data darf nicht NULL sein")
        End If

        If RSAcsp Is Nothing Then Throw New Exception("Kein RSACryptoServiceProvider vorhanden. Kein gültiger Schlüssel?")


        Dim maxDataLength As Integer = CInt(RSAcsp.KeySize / 16 - 6)
        If data.Length > maxDataLength Then
            Throw New Exception("Daten-String zu lang für diese Operation. Darf max. 1/16-6 der Schlüssellänge " & _
                                "(also hier " & maxDataLength & " Zeichen, da der Schlüssel " & RSAcsp.KeySize & _
                                " bit lang ist.)")
        End If

        ' RSA-Verschlüsseln
        Dim bytes As Byte() = (New UnicodeEncoding).GetBytes(data)

        ' Verschlüsseln, Base64-codieren und zurückgeben
        Return Convert.ToBase64String(RSAcsp.Encrypt(bytes, False))
    End Function

    ''' <summary>
    ''' Entschlüsselt den übergebenen Text mit dem bereitgestellten geheimen RSA-Provider.
    ''' </summary>
    ''' <param name="cipherData">zu entschlüsselner Text</param>
    ''' <param name="rsaCsp">CryptoServiceProvider bzw. Instanzvariable eines RSATripleDes</param>
    ''' <returns>entschlüsselte Daten</returns>
    ''' <remarks>wirft eine Exception, wenn der bereitgestellte Schlüssel keinen privaten Teil enthält</remarks>
    Friend Shared Function Decrypt(ByVal cipherData As String, ByVal rsaCsp As RSACryptoServiceProvider) As String
        If rsaCsp Is Nothing OrElse rsaCsp.PublicOnly Then Return Nothing

        Dim data As String = ""

        Try
            Dim uTF8 As New UnicodeEncoding
            Dim encryptedBytes As Byte() = Convert.FromBase64String(cipherData)

            ' RSA-Entschlüsseln
            Dim decryptedBytes As Byte() = rsaCsp.Decrypt(encryptedBytes, False)
            data = uTF8.GetString(decryptedBytes)

        Catch
            data = Nothing
        End Try
        Return data

    End Function

End Class
End Namespace
