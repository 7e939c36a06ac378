Imports System.IO
Imports System.Security.Cryptography

Namespace Crypto
    ''' <summary>
    ''' RSABase. Basisklasse für RSA-Schlüsselverwaltung und Verschlüsselung/Entschlüsselung. Stellt statische Methoden
    ''' zum Erzeugen und Ändern von Schlüsselpaaren und Privaten Schlüsseln zur Verfügung.
    ''' </summary>
    Public MustInherit Class RSABase
        ''' <summary>
        ''' Shared with derived classes. Nothing means no key is loaded, and every property and Load
        ''' method tests for that.
        ''' </summary>
        Protected Friend InstanceRSAcsp As RSACryptoServiceProvider = Nothing

#Region "New"

        ''' <summary>
        ''' Initiales Erstellen einer Instanz, ohne Kennung.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Initiales Erstellen einer Instanz, Kennung in Binärdatei oder Container.
        ''' </summary>
        ''' <param name="rsaKeyOrFileName">Schlüssel-Ressource (Dateiname oder Name eines Schlüssel-Containers).</param>
        ''' <remarks></remarks>
        Protected Sub New(rsaKeyOrFileName As String)
            ' An empty password and False accept a public or a private key.
            InstanceRSAcsp = RSAKeyManager.GetRSACsp(rsaKeyOrFileName, "", False)
        End Sub

        ''' <summary>
        ''' Initiales Erstellen einer Instanz, Kennung in Binärdatei.
        ''' </summary>
        ''' <param name="rsaKeyOrFileName">Schlüssel-Dateiname.</param>
        ''' <param name="privateKeyPassword">Ggf. Passwort für den Schlüssel oder Null bei unverschlüsselter Datei.</param>
        ''' <remarks></remarks>
        Protected Sub New(rsaKeyOrFileName As String, privateKeyPassword As String)
            InstanceRSAcsp = RSAKeyManager.GetRSACsp(rsaKeyOrFileName, privateKeyPassword, False)
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gibt an, ob ein gültiges Schlüsselpaar oder ein Öffentlicher Schlüssel geladen ist.
        ''' </summary>
        ''' <value>True, Wenn ein Schlüsselpaar oder ein Öffentlicher Schlüssel geladen ist, ansonsten False.</value>
        ''' <remarks></remarks>
        Public ReadOnly Property HasValidKey As Boolean
            Get
                ' This only checks that the field is not Nothing, so a key with only the public
                ' part also counts.
                Return CBool(InstanceRSAcsp IsNot Nothing)
            End Get
        End Property

        ''' <summary>
        ''' Gibt an, ob ein gültiger privater Schlüssel geladen ist.
        ''' </summary>
        ''' <value>True, wenn ein gültiger privater Schlüssel geladen ist, sonst False.</value>
        ''' <remarks></remarks>
        Public ReadOnly Property HasValidPrivateKey As Boolean
            Get
                ' PublicOnly is False only when the private parameters are present.
                Return CBool(InstanceRSAcsp IsNot Nothing AndAlso InstanceRSAcsp.PublicOnly = False)
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Löschen des geladenen Schlüssels (und damit der gesamten internen Struktur).
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub UnloadKey()
            If InstanceRSAcsp IsNot Nothing Then
                ' The field is reset after Clear() so that HasValidKey and HasValidPrivateKey
                ' report False.
                InstanceRSAcsp.Clear()
                InstanceRSAcsp = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Laden eines beliebigen Schlüssels aus Container oder Datei in die Instanz.
        ''' </summary>
        ''' <param name="rsaKeyOrFileName">Schlüssel-Ressource (Dateiname oder Name eines Schlüssel-Containers).</param>
        ''' <returns>True, wenn erfolgreich, sonst False.</returns>
        ''' <remarks></remarks>
        Public Function LoadKey(rsaKeyOrFileName As String) As Boolean
            ' Any previously loaded key is released first, even when loading fails.
            ' The result is judged only by whether the field is Nothing.
            UnloadKey()
            InstanceRSAcsp = RSAKeyManager.GetRSACsp(rsaKeyOrFileName, "", False)
            Return CBool(InstanceRSAcsp IsNot Nothing)
        End Function

        ''' <summary>
        ''' Laden eines beliebigen Schlüssels aus Dateien in die Instanz.
        ''' </summary>
        ''' <param name="rsaKeyOrFileName">Schlüssel-Dateiname.</param>
        ''' <param name="privateKeyPassword">Ggf. Passwort für den Schlüssel oder Null bei unverschlüsselter Datei.</param>
        ''' <returns>True, wenn erfolgreich, sonst False.</returns>
        ''' <remarks></remarks>
        Public Function LoadKey(rsaKeyOrFileName As String, privateKeyPassword As String) As Boolean
            UnloadKey()
            InstanceRSAcsp = RSAKeyManager.GetRSACsp(rsaKeyOrFileName, privateKeyPassword, False)
            Return CBool(InstanceRSAcsp IsNot Nothing)
        End Function

        ''' <summary>
        ''' Laden eines Privaten Schlüssels aus Container oder Datei in die Instanz.
        ''' </summary>
        ''' <param name="rsaKeyOrFileName">Schlüssel-Ressource (Dateiname oder Name eines Schlüssel-Containers).</param>
        ''' <returns>True, wenn erfolgreich, sonst False.</returns>
        ''' <remarks></remarks>
        Public Function LoadPrivateKey(rsaKeyOrFileName As String) As Boolean
            ' True demands a key that includes the private part.
            UnloadKey()
            InstanceRSAcsp = RSAKeyManager.GetRSACsp(rsaKeyOrFileName, "", True)
            Return CBool(InstanceRSAcsp IsNot Nothing)
        End Function

        ''' <summary>
        ''' Laden eines privaten Schlüssels aus Datei in die Instanz.
        ''' </summary>
        ''' <param name="rsaKeyOrFileName">Schlüssel-Dateiname.</param>
        ''' <param name="privateKeyPassword">Ggf. Passwort für den Schlüssel oder Null bei unverschlüsselter Datei.</param>
        ''' <returns>True, wenn erfolgreich, sonst False.</returns>
        ''' <remarks></remarks>
        Public Function LoadPrivateKey(rsaKeyOrFileName As String, privateKeyPassword As String) As Boolean
            UnloadKey()
            InstanceRSAcsp = RSAKeyManager.GetRSACsp(rsaKeyOrFileName, privateKeyPassword, True)
            Return CBool(InstanceRSAcsp IsNot Nothing)
        End Function

        ''' <summary>
        ''' Ändern des Passworts eines Privaten Schlüssels.
        ''' Der Schlüssel wird mit dem alten Passwort entschlüsselt und mit dem neuen Passwort verschlüsselt
        ''' in die Originaldatei zurückgeschrieben.
        ''' </summary>
        ''' <param name="privateKeyFileName">Private Key Dateiname mit Pfad.</param>
        ''' <param name="oldPrivateKeyPassword">Altes Passwort.</param>
        ''' <param name="newPrivateKeyPassword">Neues Passwort.</param>
        ''' <returns>True, wenn erfolgreich.</returns>
        ''' <remarks></remarks>
        Public Shared Function ChangePrivateKeyPassword(privateKeyFileName As String,
                                                        oldPrivateKeyPassword As String,
                                                        newPrivateKeyPassword As String) As Boolean
            Try
                'Schlüssel entschlüsseln
                Dim rsaKey As String = RSAKeyManager.GetKey(privateKeyFileName, oldPrivateKeyPassword, True)
                ' A wrong old password or an unreadable file returns False before the file is
                ' touched.
                If String.IsNullOrEmpty(rsaKey) Then
                    Return False
                End If

                'Schlüssel verschlüsseln
                Dim cipher As String = AESCrypto.EncryptByPassword(rsaKey, newPrivateKeyPassword, "Dornelin.Crypto")

                'Schlüssel schreiben
                Using sw As StreamWriter = File.CreateText(privateKeyFileName)
                    ' File.CreateText has already truncated the original file at this point. The new
                    ' content replaces it completely.
                    sw.Write(cipher)
                    sw.Close()
                End Using
                Return True

            Catch
                ' Any exception, including from file access, gives False.
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Erstellt und Speichert ein Schlüsselpaar im XML-Format.
        ''' Der Geheime Schlüssel wird unverschlüsselt und gut lesbar abgelegt.
        ''' Der Öffentliche Schlüssel wird gut lesbar abgelegt.
        ''' Die Schlüssel werden mittels der "ToXmlString" Funktion von "System.Security.Cryptography.RSACryptoServiceProvider"
        ''' erstellt.
        ''' </summary>
        ''' <param name="keySize">Schlüssellänge in Bits.</param>
        ''' <param name="privateKeyFileName">Dateiname für den Geheimen Schlüssel.</param>
        ''' <param name="publicKeyFileName">Dateiname für den Öffentlichen Schlüssel.</param>
        ''' <returns>True, wenn erfolgreich.</returns>
        ''' <remarks></remarks>
        Public Shared Function GenerateKeys(keySize As Integer,
                                            privateKeyFileName As String,
                                            publicKeyFileName As String) As Boolean
            ' A Nothing password means the private key file is written unencrypted.
            Return GenerateKeys(keySize, privateKeyFileName, Nothing, publicKeyFileName)
        End Function

        ''' <summary>
        ''' Erstellt und Speichert ein Schlüsselpaar im XML-Format.
        ''' Der Geheime Schlüssel wird ohne Passwort unverschlüsselt und gut lesbar abgelegt, sonst mit dem Passwort verschlüsselt.
        ''' Der Öffentliche Schlüssel wird gut lesbar abgelegt.
        ''' Die Schlüssel werden mittels der "ToXmlString" Funktion von "System.Security.Cryptography.RSACryptoServiceProvider"
        ''' erstellt.
        ''' </summary>
        ''' <param name="keySize">Schlüssellänge in Bits.</param>
        ''' <param name="privateKeyFileName">Dateiname für den Geheimen Schlüssel.</param>
        ''' <param name="privateKeyPassword">Für den Geheimen Schlüssel zu verwendendes Passwort.</param>
        ''' <param name="publicKeyFileName">Dateiname für den Öffentlichen Schlüssel.</param>
        ''' <returns>True, wenn erfolgreich.</returns>
        ''' <remarks></remarks>
        Public Shared Function GenerateKeys(keySize As Int32,
                                            privateKeyFileName As String,
                                            privateKeyPassword As String,
                                            publicKeyFileName As String) As Boolean

            Try
                ' keySize must be a size the provider accepts, from 384 to 16384 bits in steps of
                ' 8. Otherwise the constructor throws and the result is False.
                Using RSA As New RSACryptoServiceProvider(keySize)

                    'Privater Schlüssel
                    Dim rsaString As String = RSA.ToXmlString(True)

                    ' Nothing and "" both mean the private key is stored as plain XML.
                    If String.IsNullOrEmpty(privateKeyPassword) Then
                        'Unverschlüsselter lesbarer XML-Code
                        rsaString = rsaString.Replace("<", vbCrLf & "<")
                        ' A line break goes before every '<' and after every '>', so each tag and
                        ' value stands on its own line. The encrypted variant keeps the single-line
                        ' XML.
                        rsaString = rsaString.Replace(">", ">" & vbCrLf)
                    Else
                        'Verschlüsselt mit Benutzer-Passwort
                        rsaString = AESCrypto.EncryptByPassword(rsaString, privateKeyPassword, "Dornelin.Crypto")
                    End If

                    ' An existing file is overwritten.
                    Dim sw As StreamWriter = File.CreateText(privateKeyFileName)
                    sw.Write(rsaString)
                    sw.Close()

                    'Öffentlicher Schlüssel - unverschlüsselt
                    sw = File.CreateText(publicKeyFileName)
                    ' False exports only the modulus and exponent.
                    rsaString = RSA.ToXmlString(False)
                    rsaString = rsaString.Replace("<", vbCrLf & "<")
                    rsaString = rsaString.Replace(">", ">" & vbCrLf)
                    sw.Write(rsaString)
                    sw.Close()
                End Using

                ' The private key file is written first. A failure while writing the public key
                ' returns False but leaves that file on disk.
                Return True

            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Prüfung, ob es sich bei der spezifizierten Zeichenfolge um einem gültigen RSA-Key handelt.
        ''' </summary>
        ''' <param name="rsaKeyOrFileName">Dateiname oder Inhalt des Schlüssels.</param>
        ''' <returns>True, wenn gültig, sonst False.</returns>
        ''' <remarks></remarks>
        Public Shared Function isAValidKey(rsaKeyOrFileName As String) As Boolean
            ' Defaults: no password, and any key type is accepted.
            Return isAValidKey(rsaKeyOrFileName, "", False)
        End Function

        ''' <summary>
        ''' Prüfung, ob es sich bei der spezifizierten Zeichenfolge um einem gültigen RSA-Key handelt.
        ''' </summary>
        ''' <param name="rsaKeyOrFileName">Dateiname oder Inhalt des Schlüssels.</param>
        ''' <param name="isPrivateKey">Handelt es sich um einen Geheimen Schlüssel? Parameter wird ignoriert, wenn rsaKeyOrFileName ein Pfad ist.</param>
        ''' <returns>True, wenn gültig, sonst False.</returns>
        ''' <remarks></remarks>
        Public Shared Function isAValidKey(rsaKeyOrFileName As String, isPrivateKey As Boolean) As Boolean
            ' Defaults to an empty password.
            Return isAValidKey(rsaKeyOrFileName, "", isPrivateKey)
        End Function

        ''' <summary>
        ''' Prüfung, ob es sich bei der spezifizierten Zeichenfolge um einem gültigen RSA-Key handelt.
        ''' </summary>
        ''' <param name="rsaKeyOrFileName">Dateiname oder Inhalt des Schlüssels.</param>
        ''' <param name="privateKeyPassword">Für den Geheimen Schlüssel zu verwendendes Passwort.</param>
        ''' <returns>True, wenn gültig, sonst False.</returns>
        ''' <remarks></remarks>
        Public Shared Function isAValidKey(rsaKeyOrFileName As String, privateKeyPassword As String) As Boolean
            ' Defaults to accepting any key type.
            Return isAValidKey(rsaKeyOrFileName, privateKeyPassword, False)
        End Function

        ''' <summary>
        ''' Prüfung, ob es sich bei der spezifizierten Zeichenfolge um einem gültigen RSA-Key handelt.
        ''' </summary>
        ''' <param name="rsaKeyOrFileName">Dateiname oder Inhalt des Schlüssels.</param>
        ''' <param name="privateKeyPassword">Für den Geheimen Schlüssel zu verwendendes Passwort.</param>
        ''' <param name="isPrivateKey">Handelt es sich um einen Geheimen Schlüssel? Parameter wird ignoriert, wenn rsaKeyOrFileName ein Pfad ist.</param>
        ''' <returns>True, wenn gültig, sonst False.</returns>
        ''' <remarks></remarks>
        Public Shared Function isAValidKey(rsaKeyOrFileName As String,
                                           privateKeyPassword As String,
                                           isPrivateKey As Boolean) As Boolean
            ' The key counts as valid when GetRSACsp returns a provider. That provider is then
            ' released.
            Using csp As RSACryptoServiceProvider = RSAKeyManager.GetRSACsp(rsaKeyOrFileName, privateKeyPassword, isPrivateKey)
                Return CBool(csp IsNot Nothing)
            End Using
        End Function

#End Region

    End Class
End Namespace
