Imports System
Imports System.Text
Imports System.Security.Cryptography

Namespace Crypto
''' <summary>
''' dient der Signatur von Daten mittels asymmetrischen RSA-Verfahren
''' </summary>
Public Class RSASign
    Inherits RSABase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' nimmt beim Erzeugen einer Instanz gleich einen öffentlichen RSA-Schlüssel (statisch) aus Datei oder reinem String entgegen
    ''' </summary>
    ''' <param name="rsaKeyOrFileName">XML-String oder kompletter Dateiname</param>
    Public Sub New(ByVal rsaKeyOrFileName As String)
        MyBase.New(rsaKeyOrFileName)
    End Sub

    ''' <summary>
    ''' nimmt beim Erzeugen einer Instanz gleich einen privaten RSA-Schlüssel (statisch) aus Datei oder reinem String entgegen
    ''' </summary>
    ''' <param name="rsaKeyOrFileName">XML-String oder kompletter Dateiname</param>
    ''' <param name="privateKeyPassword">Passwort für den verschlüsselten privaten Key</param>
    Public Sub New(ByVal rsaKeyOrFileName As String, ByVal privateKeyPassword As String)
        MyBase.New(rsaKeyOrFileName, privateKeyPassword)
    End Sub

    ''' <summary>
    ''' erzeugt eine RSA-Signatur des übergebenen Textes mit dem bereitgestellten privaten Schlüssel (Instanzmethode).
    ''' </summary>
    ''' <param name="message">Text, der signiert werden soll</param>
    ''' <returns>Base64-codierte Signatur</returns>
    ''' <remarks>wirft eine Exception, wenn der bereitgestellte Schlüssel keinen privaten Teil enthält</remarks>
    Public Function Sign(ByVal message As String) As String
        If InstanceRSAcsp Is Nothing OrElse InstanceRSAcsp.PublicOnly Then
            Throw New Exception("Kein gültiger privater Schlüssel geladen!")
        End If

        ' SHA-1 Signatur erzeugen

        Dim messageBytes As Byte() = (New UnicodeEncoding).GetBytes(message)
        Dim signatureBytes As Byte() = InstanceRSAcsp.SignData(messageBytes, New SHA1CryptoServiceProvider)
        Dim signature As String = Convert.ToBase64String(signatureBytes)

        Return signature

    End Function

    ''' <summary>
    ''' überprüft die RSA-Signatur des übergebenen Textes mit dem bereitgestellten öffentlichen Schlüssel (Instanzmethode).
    ''' </summary>
    ''' <param name="message">Text, der signiert wurde</param>
    ''' <param name="signature">Signatur, Base64-codiert</param>
    ''' <returns>false, wenn Signatur fehlerhaft</returns>
    ''' <remarks>wirft eine Exception, wenn der bereitgestellte Schlüssel keinen öffentlichen Teil enthält</remarks>
    Public Function Verify(ByVal message As String, ByVal signature As String) As Boolean
        Dim signatureBytes As Byte() = Convert.FromBase64String(signature)
        Dim messageBytes As Byte() = (New UnicodeEncoding).GetBytes(message)

        ' Signatur überprüfen
        Return (InstanceRSAcsp.VerifyData(messageBytes, New SHA1CryptoServiceProvider, signatureBytes))
    End Function


End Class
End Namespace
