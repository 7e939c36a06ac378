Imports System.Security.Cryptography

Namespace Crypto
''' <summary>
''' RSAAESCrypto
''' Hybride Verschlüsselung von Zeichenfolgen.
''' Der Zufallsschlüssel wird für jede zu verschlüsselnde Zeichenfolge neu generiert. (Random Key)
''' </summary>
''' <remarks>
''' Verschlüsselung:
''' Der Random Key wird mit RSA verschlüsselt, die Daten selbst mit AES.
''' Der RSA Key muss als Parameter übergeben oder in der Instanz geladen worden sein.
''' </remarks>
Public Class RSAAESCrypto
    Inherits RSABase

#Region "New"

    ''' <summary>
    ''' No key is loaded, so a key must be loaded before the instance Encrypt or Decrypt is used.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(rsaKeyOrFileName As String)
        MyBase.New(rsaKeyOrFileName)
    End Sub

    Public Sub New(rsaKeyOrFileName As String, privateKeyPassword As String)
        MyBase.New(rsaKeyOrFileName, privateKeyPassword)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Verschlüsselung.
    ''' Shared Methode.
    ''' </summary>
    ''' <param name="data">Zu verschlüsselnde Daten.</param>
    ''' <param name="rsaKeyOrFileName">Kennung für den RSACsp oder Dateiname.</param>
    ''' <returns>Chiffretext in Base64-Kodierung.</returns>
    ''' <remarks></remarks>
    Public Shared Function Encrypt(ByVal data As String, ByVal rsaKeyOrFileName As String) As String
        If (data Is Nothing) Then
            Throw New ArgumentNullException("data", "Data darf nicht NULL sein")
        End If

        ' Encryption only needs the public key, so False is passed and a public key file is
        ' enough.
        Using rsaCsp As RSACryptoServiceProvider = RSAKeyManager.GetRSACsp(rsaKeyOrFileName, "", False)
            Return RSAAESCrypto.Encrypt(data, rsaCsp)
        End Using
    End Function

    ''' <summary>
    ''' Entschlüsselung.
    ''' Shared Methode.
    ''' </summary>
    ''' <param name="cipherData">Chiffredaten in Base64-Kodierung.</param>
    ''' <param name="rsaKeyOrFileName">Kennung für den RSACsp oder Dateiname.</param>
    ''' <param name="privateKeyPassword">Ggf. Passwort für den Schlüssel oder Null bei unverschlüsselter Datei.</param>
    ''' <returns>Klartext, bei Fehler Nothing.</returns>
    ''' <remarks></remarks>
    Public Shared Function Decrypt(ByVal cipherData As String, ByVal rsaKeyOrFileName As String, privateKeyPassword As String) As String
        ' True is passed because decrypting the AES key needs the private key.
        Using rsaCsp As RSACryptoServiceProvider = RSAKeyManager.GetRSACsp(rsaKeyOrFileName, privateKeyPassword, True)
            Return RSAAESCrypto.Decrypt(cipherData, rsaCsp)
        End Using
    End Function

    ''' <summary>
    ''' Verschlüsselung.
    ''' Instanz-Methode.
    ''' </summary>
    ''' <param name="data">Zu verschlüsselnde Daten.</param>
    ''' <returns>Chiffretext in Base64-Kodierung.</returns>
    ''' <remarks></remarks>
    Public Function Encrypt(ByVal data As String) As String
        If (data Is Nothing) Then
            Throw New ArgumentNullException("data", "Data darf nicht NULL sein")
        End If

        ' If no key is loaded, InstanceRSAcsp is Nothing and the shared Encrypt throws.
        Return RSAAESCrypto.Encrypt(data, InstanceRSAcsp)
    End Function

    ''' <summary>
    ''' Entschlüsselung.
    ''' Instanz-Methode.
    ''' </summary>
    ''' <param name="cipherData">Chiffretext in Base64-Kodierung.</param>
    ''' <returns>Klartext, bei Fehler Nothing.</returns>
    ''' <remarks></remarks>
    Public Function Decrypt(ByVal cipherData As String) As String
        Return RSAAESCrypto.Decrypt(cipherData, InstanceRSAcsp)
    End Function

    ''' <summary>
    ''' Hybride Verschlüsselung von Zeichenfolgen.
    ''' RSA zur Verschlüsselung des Random-Keys.
    ''' Die Daten selbst mit AES verschlüsseln.
    ''' Shared Methode.
    ''' </summary>
    ''' <param name="data">Daten als Zeichenfolge.</param>
    ''' <param name="rsaCsp">RSACryptoServiceProvider-Instanz (mit keySize > 384).</param>
    ''' <returns>Zeichenfolge mit Base64-kodierten Chiffredaten.</returns>
    ''' <remarks></remarks>
    Friend Shared Function Encrypt(ByVal data As String, ByVal rsaCsp As RSACryptoServiceProvider) As String
        If (data Is Nothing) Then
            Throw New ArgumentNullException("data", "Data darf nicht NULL sein")
        End If

        If (rsaCsp Is Nothing) Then
            ' Unlike Decrypt, a missing key raises an exception instead of returning Nothing.
            Throw New System.Exception("Kein gültiger Schlüssel vorhanden.")
        End If

        'Key für die symmetrische Verschlüsselung der Daten generieren
        Dim rijndael As New RijndaelManaged()
        ' A new random 256-bit AES key is made for every call. The RijndaelManaged object is only
        ' used as the key source.
        Dim rijKey As Byte() = rijndael.Key

#Region "rsa"
        'Chiffredaten erstellen
        Dim rijCipher() As Byte = AESCrypto.EncryptToByteArray(data, rijKey)

        'Key verschlüsseln
        Dim rsaCipher() As Byte = rsaCsp.Encrypt(rijKey, False)

        'Chiffretext erstellen (Array mit 0 beginnend)
        '. Key-Cipher
        '. IV
        '. Daten-Cipher

        Dim cipherData As Byte() = New Byte((rsaCipher.Length + rijCipher.Length) - 1) {}

        ' The layout is the RSA-encrypted key, then the 16-byte IV, then the AES cipher. With
        ' PKCS#1 v1.5 padding (fOAEP False), the RSA part is always KeySize/8 bytes long. Example:
        ' a 2048-bit key and "Hello" give 256 + 32 = 288 bytes, or 384 Base64 characters.
        Array.Copy(rsaCipher, cipherData, rsaCipher.Length)

        Array.Copy(rijCipher, 0, cipherData, rsaCipher.Length, rijCipher.Length)

        Return Convert.ToBase64String(cipherData)
#End Region
    End Function

    ''' <summary>
    ''' Entschlüsselung der Kombination aus RSA für den Schlüssel und AES für die Daten.
    ''' Shared Methode.
    ''' </summary>
    ''' <param name="cipherData">Verschlüsselte Daten als Base64-kodierte Zeichenfolge.</param>
    ''' <param name="rsaCsp">RSACryptoServiceProvider-Instanz (mit keySize > 384).</param>
    ''' <returns>Klartext, bei Fehler Nothing.</returns>
    ''' <remarks></remarks>
    Friend Shared Function Decrypt(ByVal cipherData As String, ByVal rsaCsp As RSACryptoServiceProvider) As String
        If (rsaCsp Is Nothing) Then
            Return Nothing
        End If

        ' A public-only key cannot decrypt the AES key, so the result is Nothing.
        If rsaCsp.PublicOnly Then
            Return Nothing
        End If

        Try
            Dim bCipherData As Byte() = Convert.FromBase64String(cipherData)

            ' The RSA part is cut off by key size. Example: 2048 bits gives 256 bytes. The key
            ' must therefore have the same size as the one used to encrypt.
            Dim keySize As Integer = CInt(rsaCsp.KeySize / 8)

            'Split cipherData into RSACipher und AESCipher
            Dim bRsaCipher As Byte() = New Byte(keySize - 1) {}
            ' Input shorter than the RSA part gives a negative length. The exception is caught and
            ' the result is Nothing.
            Dim bAesCipher As Byte() = New Byte((bCipherData.Length - keySize) - 1) {}

            Array.Copy(bCipherData, bRsaCipher, keySize)

            Array.Copy(bCipherData, keySize, bAesCipher, 0, bAesCipher.Length)

            'Decrypt RSAKey
            Dim rijKey As Byte() = rsaCsp.Decrypt(bRsaCipher, False)

            'Decrypt Data
            Return AESCrypto.Decrypt(bAesCipher, rijKey)

        Catch
            ' Bad Base64, the wrong private key or a damaged cipher all give Nothing.
            Return Nothing
        End Try
    End Function

#End Region

End Class
End Namespace
