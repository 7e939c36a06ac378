Imports System.IO
Imports System.Security.Cryptography

Namespace Crypto
    ''' <summary>
    ''' AESCrypto
    ''' Verschlüsseln und dechriffrieren von Zeichenfolgen mit dem Random-Key-Verfahren.
    ''' </summary>
    ''' <remarks>
    '''Zum Verschlüsseln gibt es 2 Varianten:
    ''' 1) Verschlüsselung mit einem Key, der als Parameter übergeben oder abgefragt werden muss (RandomKey).
    ''' 2) Verschlüsselung mit einem Passwort, aus dem der Key generiert wird (UserPassword).
    ''' 
    ''' <p>Der Key wird per Zufallszahlengenerator erzeugt.</p>
    ''' <p>Die Verschlüsselungsalgorithmen enthalten einen Zufallsanteil (IV), sodass ein mit demselben Key (bzw. demselben 
    ''' Passwort) verschlüsselter Text unterschiedliche Chiffretexte ergibt. Ohne diesen Anteil wäre die Verschlüsselung 
    ''' wesentlich leichter zu knacken, weil sich der Crypto-Analyst darauf beschränken kann, möglichst häufig auftretende 
    ''' Zeichen zu suchen, die dem Buchstaben 'E' oder dem Leerzeichen entsprechen könnte.
    ''' Der Chiffretext enthält also 2 Teile: Das IV und - nach Base64-Kodierung - die verschlüsselten Daten.
    ''' Bei der Entschlüsselung muss folglich zuerst das IV extrahiert werden.</p>
    ''' </remarks>
    Public Class AESCrypto

#Region "New"

        ''' <summary>
        ''' Private constructor: the class only has shared members and cannot be instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Zufallsschlüssel generieren.
        ''' Shared Methode.
        ''' </summary>
        ''' <returns>Schlüssel in Base64-Kodierung.</returns>
        Public Shared Function GenerateKey() As String
            ' A new RijndaelManaged creates a random key at construction. The default key size is
            ' 256 bits, so the result is 32 bytes, or 44 Base64 characters.
            Dim rm As New RijndaelManaged()
            Return Convert.ToBase64String(rm.Key)
        End Function

        ''' <summary>
        ''' Verschlüsselung mit einem Passwort.
        ''' Shared Methode.
        ''' </summary>
        ''' <param name="data">Zu verschlüsselnde Daten.</param>
        ''' <param name="password">Passwort.</param>
        ''' <param name="salt">Salt, muss 8 oder mehr Zeichen haben.</param>
        ''' <returns>Chiffretext in Base64-Kodierung.</returns>
        Public Shared Function EncryptByPassword(ByVal data As String, ByVal password As String, ByVal salt As String) As String

            ' The null check happens before key derivation, so a null text raises
            ' ArgumentNullException instead of an error from the stream writer.
            If (data Is Nothing) Then
                Throw New ArgumentNullException("data", "Data darf nicht NULL sein")
            End If

            'Schlüssel aus dem Passwort erzeugen
            Dim bKey As Byte() = PasswordDeriveBytes.DeriveBytes(32, password, salt)

            'Daten verschlüsseln 
            Return Encrypt(data, bKey)
        End Function

        ''' <summary>
        ''' Verschlüsselung mit einem Key.
        ''' Shared Methode.
        ''' </summary>
        ''' <param name="data">Zu verschlüsselnde Daten.</param>
        ''' <param name="key">Schlüssel in Base64-Kodierung.</param>
        ''' <returns>Chiffretext in Base64-Kodierung.</returns>
        ''' <remarks>Schlüssellänge 128, 192, 256 bit.</remarks>
        Public Shared Function Encrypt(ByVal data As String, ByVal key As String) As String

            If (data Is Nothing) Then
                Throw New ArgumentNullException("data", "Data darf nicht NULL sein")
            End If

            ' The key must be valid Base64 that decodes to 16, 24 or 32 bytes. Otherwise
            ' FromBase64String or the Key setter throws, and this overload does not catch it.
            Return Encrypt(data, Convert.FromBase64String(key))
        End Function

        ''' <summary>
        ''' Verschlüsselung.
        ''' Shared Methode.
        ''' </summary>
        ''' <param name="data">Zu verschlüsselnde Daten.</param>
        ''' <param name="key">Key.</param>
        ''' <returns>Chiffre inklusive IV.</returns>
        Friend Shared Function EncryptToByteArray(ByVal data As String, ByVal key As Byte()) As Byte()

            If (data Is Nothing) Then
                Throw New ArgumentNullException("data", "Data darf nicht NULL sein")
            End If

            ' This rejects a missing or empty key before RijndaelManaged is touched.
            If key Is Nothing OrElse key.Length <= 0 Then
                Throw New ArgumentNullException("Key")
            End If

            Dim mStream As MemoryStream = Nothing
            Dim cStream As CryptoStream = Nothing
            Dim sWriter As StreamWriter = Nothing
            Dim aesAlg As RijndaelManaged = Nothing

            Dim iv As Byte() = Nothing
            Try
                ' Create a RijndaelManaged object with the specified key.
                aesAlg = New RijndaelManaged()
                ' Setting Key keeps the random IV that the constructor generated. A new IV is
                ' therefore used for every call.
                aesAlg.Key = key
                ' The IV is copied out here because Clear() in the Finally block releases the
                ' algorithm object. The block size is 128 bits, so the IV is always 16 bytes,
                ' which the fixed 16 below relies on.
                iv = aesAlg.IV

                ' Create an encryptor to perform the stream transform.
                Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

                ' Create the streams used for encryption.
                mStream = New MemoryStream()
                ' The mode is CBC with PKCS7 padding by default, so the cipher length is the UTF-8
                ' byte count rounded up to the next multiple of 16. An empty text still gives one
                ' 16-byte block.
                cStream = New CryptoStream(mStream, encryptor, CryptoStreamMode.Write)
                ' StreamWriter writes UTF-8 without BOM, which the StreamReader in Decrypt reads
                ' back.
                sWriter = New StreamWriter(cStream)

                'Write all data to the stream.
                sWriter.Write(data)

            Finally
                ' Clean things up.

                ' Close the streams.
                If Not sWriter Is Nothing Then
                    ' The order matters. Closing the writer flushes the CryptoStream, and closing
                    ' that writes the final padded block. Reading the MemoryStream earlier would
                    ' miss the last block.
                    sWriter.Close()
                End If

                If Not cStream Is Nothing Then
                    cStream.Close()
                End If

                ' MemoryStream.ToArray still works after Close, which is why the cipher bytes are
                ' read after the Finally block.
                If Not mStream Is Nothing Then
                    mStream.Close()
                End If

                ' Clear the RijndaelManaged object.
                If Not aesAlg Is Nothing Then
                    aesAlg.Clear()
                End If
            End Try

            ' Return the encrypted bytes from the memory stream.
            Dim cipherBytes As Byte() = mStream.ToArray()

            'Return Array of IV + Cipher
            Dim cipherBytesIV As Byte() = New Byte((cipherBytes.Length + 16) - 1) {}

            ' The output layout is bytes 0-15 for the IV, then the cipher. Example: "Hello" is 5
            ' bytes, padded to 16, so 16 + 16 = 32 bytes, or 44 Base64 characters.
            Array.Copy(iv, cipherBytesIV, 16)

            ' Every Decrypt overload relies on this layout: the IV comes first, with a fixed
            ' length of 16.
            Array.Copy(cipherBytes, 0, cipherBytesIV, 16, cipherBytes.Length)

            Return cipherBytesIV

        End Function

        ''' <summary>
        ''' Verschlüsselung.
        ''' Shared Methode.
        ''' </summary>
        ''' <param name="data">Zu verschlüsselnde Daten.</param>
        ''' <param name="key">Schlüssel als Byte-Array.</param>
        ''' <returns>Chiffretext in Base64-Kodierung.</returns>
        Friend Shared Function Encrypt(ByVal data As String, ByVal key As Byte()) As String
            If (data Is Nothing) Then
                Throw New ArgumentNullException("data", "Data darf nicht NULL sein")
            End If

            ' The Base64 text contains the IV followed by the cipher, as produced by
            ' EncryptToByteArray.
            Return Convert.ToBase64String(EncryptToByteArray(data, key))
        End Function

        ''' <summary>
        ''' Entschlüsselung mit einem Passwort.
        ''' Shared Methode.
        ''' </summary>
        ''' <param name="cipherDataAndIV">Chiffretext (Cipher und IV) in Base64-Kodierung.</param>
        ''' <param name="password">Passwort.</param>
        ''' <param name="salt">Salt, muss 8 oder mehr Zeichen haben.</param>
        ''' <returns>Klartext, bei Fehler Nothing (Exceptions unterdrückt).</returns>
        Public Shared Function DecryptByPassword(ByVal cipherDataAndIV As String, ByVal password As String, ByVal salt As String) As String
            ' Decryption only works with the same password and salt as EncryptByPassword. Both
            ' derive 32 bytes, giving AES-256.
            Try
                Dim Key As Byte() = PasswordDeriveBytes.DeriveBytes(32, password, salt)
                Return Decrypt(cipherDataAndIV, Key)

            Catch
                ' Every failure gives Nothing: bad Base64, a wrong password or a padding error.
                ' Callers cannot tell these cases apart.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Entschlüsselung.
        ''' Shared Methode.
        ''' </summary>
        ''' <param name="cipherDataAndIV">Chiffretext (Cipher und IV) in Base64-Kodierung.</param>
        ''' <param name="key">Schlüssel in Base64-Kodierung.</param>
        ''' <returns>Klartext, bei Fehler Nothing (Exceptions unterdrückt).</returns>
        Public Shared Function Decrypt(ByVal cipherDataAndIV As String, ByVal key As String) As String
            Try
                'Split cipherDataAndIV into IV And CipherData
                Dim bCipherDataandIV As Byte() = Convert.FromBase64String(cipherDataAndIV)

                ' Input shorter than 16 bytes gives a negative array length. The exception is
                ' caught and the result is Nothing.
                Dim bCipherData As Byte() = New Byte((bCipherDataandIV.Length - 16) - 1) {}
                Dim bIV As Byte() = New Byte(15) {}

                ' The first 16 bytes are the IV and the rest is the cipher, matching
                ' EncryptToByteArray.
                Array.Copy(bCipherDataandIV, bIV, 16)

                Array.Copy(bCipherDataandIV, 16, bCipherData, 0, bCipherData.Length)

                'Decrypt CipherData and return clear text
                Return Decrypt(bCipherData, Convert.FromBase64String(key), bIV)

            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Entschlüsselung.
        ''' Shared Methode.
        ''' </summary>
        ''' <param name="cipherDataAndIV">Chiffretext (Cipher und IV) in Base64-Kodierung.</param>
        ''' <param name="key">Schlüssel als Byte-Array.</param>
        ''' <returns>Klartext, bei Fehler Nothing (Exceptions unterdrückt).</returns>
        Friend Shared Function Decrypt(ByVal cipherDataAndIV As String, ByVal key As Byte()) As String
            ' A null or empty string returns Nothing before any Base64 parsing.
            If String.IsNullOrEmpty(cipherDataAndIV) Then
                Return Nothing
            End If

            Try
                'Split cipherDataAndIV into IV And CipherData
                Dim bCipherDataandIV As Byte() = Convert.FromBase64String(cipherDataAndIV)

                ' As in the Base64-key overload, input shorter than 16 bytes throws here and ends
                ' as Nothing.
                Dim bCipherData As Byte() = New Byte((bCipherDataandIV.Length - 16) - 1) {}
                Dim bIV As Byte() = New Byte(15) {}

                Array.Copy(bCipherDataandIV, bIV, 16)

                Array.Copy(bCipherDataandIV, 16, bCipherData, 0, bCipherData.Length)

                'Decrypt CipherData and return clear text
                Return Decrypt(bCipherData, key, bIV)

            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Entschlüsselung.
        ''' Shared Methode.
        ''' </summary>
        ''' <param name="cipherDataAndIV">Chiffretext (Cipher und IV) als Byte-Array.</param>
        ''' <param name="key">Schlüssel als Byte-Array.</param>
        ''' <returns>Klartext, bei Fehler Nothing (Exceptions unterdrückt).</returns>
        Friend Shared Function Decrypt(ByVal cipherDataAndIV() As Byte, ByVal key() As Byte) As String
            Try
                ' Exactly 16 bytes leaves an empty cipher. The three-argument Decrypt returns
                ' Nothing for that.
                If (cipherDataAndIV.Length < 16) Then
                    Return Nothing
                End If

                'Split cipherDataAndIV into IV And CipherData
                Dim bCipherData As Byte() = New Byte((cipherDataAndIV.Length - 16) - 1) {}
                Dim bIV As Byte() = New Byte(15) {}

                Array.Copy(cipherDataAndIV, bIV, 16)

                Array.Copy(cipherDataAndIV, 16, bCipherData, 0, bCipherData.Length)

                'Decrypt CipherData and return clear text
                Return Decrypt(bCipherData, key, bIV)

            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Entschlüsselung.
        ''' Shared Methode.
        ''' </summary>
        ''' <param name="cipherData">Chiffretext als Byte-Array.</param>
        ''' <param name="Key">Schlüssel als Byte-Array.</param>
        ''' <param name="IV">Initialization Vector als Byte-Array.</param>
        ''' <returns>Klartext, bei Fehler Nothing (Exceptions unterdrückt).</returns>
        Friend Shared Function Decrypt(ByVal cipherData() As Byte, ByVal Key() As Byte, ByVal IV() As Byte) As String
            'Check arguments.
            If cipherData Is Nothing OrElse cipherData.Length <= 0 Then
                ' Real ciphertext is never empty, because even empty plaintext encrypts to one
                ' 16-byte block. Empty input therefore gives Nothing, not "".
                Return Nothing
            End If

            If Key Is Nothing OrElse Key.Length <= 0 Then
                Return Nothing
            End If

            '# Fields
            Dim mStream As MemoryStream = Nothing
            Dim cStream As CryptoStream = Nothing
            Dim sReader As StreamReader = Nothing
            Dim aesAlg As RijndaelManaged = Nothing

            Dim plaintext As String = Nothing
            Try

                'Create a RijndaelManaged object with the specified key and IV.
                aesAlg = New RijndaelManaged()
                aesAlg.Key = Key
                ' An IV that is not 16 bytes long throws in the setter. The Catch below turns that
                ' into Nothing.
                aesAlg.IV = IV

                'Create a decrytor to perform the stream transform.
                Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

                'Create the streams used for decryption.
                mStream = New MemoryStream(cipherData)
                cStream = New CryptoStream(mStream, decryptor, CryptoStreamMode.Read)
                ' StreamReader defaults to UTF-8, which matches the writer in EncryptToByteArray.
                sReader = New StreamReader(cStream)

                'Read the stream into a string and return it
                plaintext = sReader.ReadToEnd()
                ' Returning inside the Try still runs the Finally cleanup.
                Return plaintext

            Catch
                ' A wrong key usually appears as a padding CryptographicException during
                ' ReadToEnd, and it is mapped to Nothing.
                Return Nothing
            Finally
                ' Errors while closing are swallowed so they do not replace the result. Clear()
                ' still runs afterwards.
                Try
                    'Close the streams.
                    If Not sReader Is Nothing Then
                        sReader.Close()
                    End If

                    If Not cStream Is Nothing Then
                        cStream.Close()
                    End If

                    If Not mStream Is Nothing Then
                        mStream.Close()
                    End If
                Catch
                End Try

                'Clear the RijndaelManaged object.
                If Not aesAlg Is Nothing Then
                    aesAlg.Clear()
                End If
            End Try
        End Function

#End Region

    End Class
End Namespace
