Imports System.Text

Namespace Crypto
    ''' <summary>
    ''' Erzeugt einen ggf. verlängerten Schlüssel auf der Basis eines Benutzerpassworts (Key Derivation Function).
    ''' KDF wird bei folgenden Problemen empfohlen:
    ''' - Kurze Passworte
    ''' - Verwen­dung von passwort-basierter Verschlüsselung
    ''' - Verschlüsselte Passworte in Datenbanken
    ''' Mehrfache Iterationen erschweren Brute-Force Attacken und Dictionary Attacken.
    ''' Ein angemessener Wert für die Iterationszahl ist selbst von der Leistung der Computer abhängig.
    ''' Empfohlene Werte liegen zwischen 1000 und 10000.
    ''' Höhere Werte erhöhen die Sicherheit gegen Brute Force Attacken, verlangsamen aber die Funktion.
    ''' </summary>
    Public Class PasswordDeriveBytes

#Region "New"

        ''' <summary>
        ''' Private constructor: the class only has shared members.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Erzeugung der Folge-Keys
        ''' </summary>
        ''' <param name="byteCount">Anzahl abzurufender Pseudozufallsbytes.</param>
        ''' <param name="password">Ausgangspasswort für die Schlüsselerstellung.</param>
        ''' <param name="salt">Salt, muss 8 oder mehr Zeichen haben.</param>
        ''' <returns>Byte Array mit Pseudozufallsbytes.</returns>
        Public Shared Function DeriveBytes(ByVal byteCount As Integer, ByVal password As String, ByVal salt As String) As Byte()
            ' This is PBKDF2 with HMAC-SHA1 and 1001 iterations. The salt is encoded as UTF-16, so
            ' 4 characters already give the 8 bytes that Rfc2898DeriveBytes requires at minimum.
            ' Changing the iteration count, the encoding or the salt makes existing ciphertexts
            ' unreadable.
            Dim Ph As New System.Security.Cryptography.Rfc2898DeriveBytes(password, Encoding.Unicode.GetBytes(salt), 1001)
            ' A new instance is made on each call, so the same password and salt always give the
            ' same bytes. A byteCount of 32 gives a 256-bit AES key.
            Return Ph.GetBytes(byteCount)
        End Function

#End Region

    End Class
End Namespace
