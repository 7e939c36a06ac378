' Wraps the SOAP calls the donation tool makes. GetvbPk asks the SZR service for a person's
' foreign bPK. It authenticates with a client certificate from the current user's store and a PVP
' token built from My.Settings, then reduces the returned list to one value or an error text.
' SubmitSpende, CheckDataBox and CheckDataBoxDatei follow one order: log in to the session
' service, stop with the mapped status text unless the status is 0, pass the session id with TId
' and BenId to the upload or databox service, then log out with logout errors ignored. The four
' service methods catch their own exceptions and report through a flag plus ErrorText on the
' returned result object, with endpoints read from My.Settings.
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Services.Protocols
Imports System.Xml
Imports SpendenWebService
Imports SpendenWebService.vbPKWebService

''' <summary>
''' Holds endpoint constants and Shared methods only; each call builds its own proxy objects, so no
''' state is kept between calls.
''' </summary>
Public Class WebSoap
    '<Link zum vbPkWebservice>
    Public Const vbPkWebLink As String = "https://pvawp.bmi.gv.at/bmi.gv.at/soap/SZ2Services/services/SZR"

    'für Feuerwehren nur zu Testzwecken!!!
    Public Const vbPkWebLinkFF As String = "https://donation-proxy.example/bmi.gv.at/soap/SZ2Services/services/SZR"

    '<Link zum vbPkWebservice Test>
    Public Const vbPkWebLinkTest As String = "https://pvawp.bmi.gv.at/at.gv.bmi.szrsrv-b/services/SZR"

    'für Feuerwehren nur zu Testzwecken!!!
    Public Const vbPkWebLinkTestFF As String = "https://donation-proxy.example/at.gv.bmi.szrsrv-b/services/SZR"

    '<Link zum Finanzonline-Spendenwebservice Login>
    Public Const SpendenLoginWebLink As String = "https://finanzonline.bmf.gv.at:443/fonws/ws/sessionService"

    '<Link zum Finanzonline-Spendenwebservice Datenübermittlung>
    Public Const SpendenWebLink As String = "https://finanzonline.bmf.gv.at/fon/ws/fileupload"

    '<Link zum Finanzonline-DataBoxwebservice>
    Public Const DataBoxWebLink As String = "https://finanzonline.bmf.gv.at/fon/ws/databox"

    '<Hersteller-ID des Fremdprogramms>
    Public Const HerstellerID As String = "YOUR_HERSTELLER_ID"

    'Parameter für vb-PK-Abfrage Mitgliedstaat
    'Bereichskennung für Zielbereich "Sonderausgaben (SA)"
    Public Const ZielBereichsKennung As String = "urn:publicid:gv.at:cdid+SA"
    'Verwaltungskennzahl -BMF ist in Table B-VG enthalten
    Public Const ZielVKZ As String = "BMF"
    ''' <summary>
    ''' The only role value placed in the token's authorize section in GetvbPk.
    ''' </summary>
    Public Const vbPKRole As String = "szr-bpk-abfrage"

    ''' <summary>
    ''' Resolves a person's foreign bPK. person, bereichsKennung and vkz go straight to GetBPK, and
    ''' vkz also forms the token's gvGid. IsError ends False with vbPK set only when exactly one
    ''' entry with a non-empty value comes back.
    ''' </summary>
    Public Shared Function GetvbPk(ByVal person As vbPKWebService.PersonInfoType, ByVal vkz As String, ByVal bereichsKennung As String) As vbPK.Result
        Dim vbPKResult As New vbPK.Result(True)

        Try
            'Initialize Webservice
            Dim szrService As New vbPKWebService.SZRService

            Dim fremdBpk As New List(Of vbPKWebService.FremdBPKType)
            Dim zielBereich As New List(Of vbPKWebService.PersonInfoType)

            ' fbp and ziel start as empty arrays. GetBPK receives them as its last two arguments,
            ' and fbp is read afterwards as the lookup result.
            Dim fbp As vbPKWebService.FremdBPKType() = fremdBpk.ToArray
            Dim ziel As vbPKWebService.PersonInfoType() = zielBereich.ToArray

            'inquiryParameter
            'Link zum Produktivsystem 
            'Link zum Testsystem
            If My.Settings.IsTestvbBK Then
                szrService.Url = My.Settings.vbPkWebLinkTest
            Else
                szrService.Url = My.Settings.vbPkWebLink
            End If

            'WebService Auth Zertifikate laden
            Dim store As X509Store = New X509Store(StoreName.My, StoreLocation.CurrentUser)
            'Mit den Rechten 'Key lesen' geöffnet
            store.Open(OpenFlags.ReadOnly)

            'zert holen
            Dim certs As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindBySubjectName, "@spendentool", True)
            'Close the Store to prevent large certificate stores from degrading performance
            store.Close()
            ' Find ran with validOnly True, so it returns only certificates whose subject name
            ' contains @spendentool and that pass chain validation. The first match becomes the
            ' TLS client certificate. Both missing branches throw into the Catch below, where the
            ' message becomes ErrorText through ex.ToString.
            If certs IsNot Nothing Then
                If certs.Count > 0 Then
                    szrService.ClientCertificates.Add(certs.Item(0))
                Else
                    Throw New Exception("Es konnte kein Zertifikat gefunden werden!" & vbNewLine & vbNewLine & "Bitte installieren Sie das Zertifikat.")
                End If
            Else
                Throw New Exception("Es konnte kein Zertifikat gefunden werden!" & vbNewLine & vbNewLine & "Bitte installieren Sie das Zertifikat.")
            End If

            ' The single request entry always asks for the target sector and authority in
            ' ZielBereichsKennung and ZielVKZ, whatever bereichsKennung and vkz the caller passed.
            Dim request As New List(Of FremdBPKRequestType)

            Dim fremdBPKRequest As New FremdBPKRequestType
            fremdBPKRequest.BereichsKennung = ZielBereichsKennung
            fremdBPKRequest.VKZ = ZielVKZ
            request.Add(fremdBPKRequest)

            'Rolle setzen
            Dim vbPKSecurity As New vbPKWebService.Security
            ' Builds the PVP token: user principal fields come from My.Settings, gvGid is derived
            ' from vkz, plus one role and version Item30.
            Dim vbPKAuth As New pvpTokenType
            Dim vbPKAuthUser As New pvpTokenTypeAuthenticateUserPrincipal
            Dim vbPKAuthenticate As New pvpTokenTypeAuthenticate

            vbPKAuthUser.userId = My.Settings.userId
            vbPKAuthUser.cn = My.Settings.cn
            vbPKAuthUser.gvOuId = My.Settings.gvOuId
            vbPKAuthUser.ou = My.Settings.ou
            vbPKAuthUser.gvSecClass = My.Settings.gvSecClass
            ' Without gvSecClassSpecified set to True, the XML serializer leaves gvSecClass out of
            ' the message.
            vbPKAuthUser.gvSecClassSpecified = True

            ' For example, vkz BMF gives AT:VKZ:BMF, which is reused as participantId so both
            ' fields name the same participant.
            vbPKAuthUser.gvGid = ("AT:VKZ:" + vkz)
            vbPKAuthenticate.Item = vbPKAuthUser
            vbPKAuthenticate.participantId = vbPKAuthUser.gvGid
            vbPKAuth.authenticate = vbPKAuthenticate
            vbPKAuth.authorize = New pvpTokenTypeAuthorize
            vbPKAuth.version = gvVersionType.Item30

            Dim vbPKAuthRole = New List(Of pvpTokenTypeAuthorizeRole)
            Dim authRole As New pvpTokenTypeAuthorizeRole
            authRole.value = vbPKRole
            vbPKAuthRole.Add(authRole)
            ' The role list is turned into an array because the token expects an array, here with
            ' exactly one element.
            vbPKAuth.authorize.role = vbPKAuthRole.ToArray

            ' The next line writes pvpToken through SecurityValue, so the header object must be
            ' assigned first.
            szrService.SecurityValue = vbPKSecurity
            szrService.SecurityValue.pvpToken = vbPKAuth

            'GetBPK
            szrService.GetBPK(person,
                              bereichsKennung,
                              vkz,
                              request.ToArray,
                              False,
                              False,
                              False,
                              False,
                              fbp,
                              ziel)

            'wenn result null
            If fbp IsNot Nothing AndAlso fbp.Count > 0 Then
                ' One entry counts as a unique match. More than one entry is reported as not
                ' uniquely identifiable. Nothing or an empty array is reported as not found.
                If fbp.Count = 1 Then
                    vbPKResult.IsError = False
                    vbPKResult.vbPK = fbp(0).FremdBPK
                Else
                    vbPKResult.IsError = True
                    vbPKResult.ErrorText = "Person konnte nicht eindeutig bestimmt werden!"
                End If
            Else
                vbPKResult.IsError = True
                vbPKResult.ErrorText = "Person konnte nicht gefunden werden!"
            End If
            ' vbPkAbfrageID wird im Anlassfall abgefragt -> Abbruch
            ' nur neue Meldungen an vbPKWebservice müssen vbPK abfragen
            If Not vbPKResult.IsError AndAlso vbPKResult.vbPK = String.Empty Then
                ' Catches a single entry without a value. VB's string = treats Nothing as equal to
                ' String.Empty, so a null FremdBPK also ends up here.
                vbPKResult.IsError = True
                vbPKResult.ErrorText = "Fehler beim Abfgragen der vbPK!"
            End If
        Catch ex As Exception
            Dim error_text As String = ""

            vbPKResult.IsError = True

            ' SOAP faults are turned into text from their fault code name through
            ' vbPK.Result.GetErrorText. Any other exception, including the missing-certificate
            ' ones, yields a newline followed by the full exception text.
            Dim SOAPEx As SoapException = TryCast(ex, SoapException)
            If SOAPEx IsNot Nothing Then
                error_text = vbPK.Result.GetErrorText(SOAPEx.Code.Name)
            Else
                error_text += vbNewLine & ex.ToString()
            End If
            vbPKResult.ErrorText = error_text
        End Try

        ' A result object is returned on every path, so callers check IsError instead of catching.
        Return vbPKResult
    End Function

    ''' <summary>
    ''' Uploads one XML document in a session: log in with the credentials in My.Settings, upload,
    ''' log out. Success is True only when the login status and the upload status are both 0.
    ''' </summary>
    Public Shared Function SubmitSpende(ByVal xml As String) As SpendenSubmit.Result
        Dim SpendenResult As New SpendenSubmit.Result
        Try
            'Initialize Webservice
            Dim SpendenLoginWebsvc As New SpendenWebService.Session.sessionService

            'Link Login
            SpendenLoginWebsvc.Url = My.Settings.SpendenLoginWebLink

            '<Parameter Login>
            '<Teilnehmeridentifikation Datenübermittler aus My.Settings>
            Dim login As New SpendenSubmit.UebermittlungInfo
            login.TId = My.Settings.tid
            ' BenId and Pin are stored encrypted in My.Settings and are decrypted here with two
            ' fixed string arguments before use.
            login.BenId = TORTERIO.Crypto.AESCrypto.DecryptByPassword(My.Settings.benid, "abcdef", "zyxwvu")

            '<Login-PIN des Datenübermittlers aus My.Settings>
            login.Pin = TORTERIO.Crypto.AESCrypto.DecryptByPassword(My.Settings.pin, "abcdef", "zyxwvu")
            '<Tool-ID des Fremdprogramms>
            login.HerstellerId = HerstellerID
            '<Parameter Upload>
            '<Uebertragungsart>
            login.Art = SpendenWebService.FileUpload.fileuploadRequestArt.Uebertragung_Zustaendiges_FA
            '<Parameter ob Echt/Test - Übermittlung
            If My.Settings.IsTestFreigabe Then
                ' IsTestFreigabe only switches the upload flag between Testdaten and Echtdaten;
                ' the endpoints stay the same in both cases.
                login.Uebermittlung = SpendenWebService.FileUpload.fileuploadRequestUebermittlung.Testdaten
            Else
                login.Uebermittlung = SpendenWebService.FileUpload.fileuploadRequestUebermittlung.Echtdaten
            End If

            ' The PIN is cut to its first 12 characters before login, so a 15-character value
            ' keeps characters 1 to 12. Len returns 0 for Nothing, so a missing PIN passes through
            ' unchanged.
            If Len(login.Pin) > 12 Then
                login.Pin = login.Pin.Substring(0, 12)
            End If

            '<Parameter UploadSummary(XmlDaten)>

            Dim msg As String = String.Empty
            ' status starts at 1, so only a login that reports 0 goes on to the upload. Any other
            ' value is mapped to text by GetErrorText and joined with the service message.
            Dim status As Integer = 1
            'Login
            Dim sessionId = SpendenLoginWebsvc.login(login.TId, login.BenId, login.Pin, login.HerstellerId, status, msg)

            If status = 0 Then
                'Übergabe der SessionID
                login.SessionID = sessionId

                'Übergabe an das Spendenverwaltungstool
                Dim SpendenWebsvc As New SpendenWebService.FileUpload.fileuploadService
                SpendenWebsvc.Url = My.Settings.SpendenWebLink

                'Upload
                Dim message As String = String.Empty
                ' The upload needs the session id from the login, together with the same TId and
                ' BenId. Its return code alone decides Success, and non-zero codes are mapped
                ' through the same GetErrorText as login codes.
                Dim stat As Integer = SpendenWebsvc.upload(login.TId, login.BenId, login.SessionID, login.Art, login.Uebermittlung, xml, message)

                If stat = 0 Then
                    SpendenResult.Success = True
                Else
                    SpendenResult.Success = False
                    SpendenResult.ErrorText = SpendenSubmit.Result.GetErrorText(stat) & vbNewLine & message
                End If

                'Session Logout
                Try
                    Dim logoutMsg As String = String.Empty
                    ' Logout runs after the upload whatever the outcome. Its errors are swallowed,
                    ' so they cannot replace the upload result already stored.
                    SpendenLoginWebsvc.logout(login.TId, login.BenId, login.SessionID, logoutMsg)
                Catch ex1 As Exception
                End Try

            Else
                SpendenResult.Success = False
                SpendenResult.ErrorText = SpendenSubmit.Result.GetErrorText(status) & vbNewLine & msg
            End If
        Catch ex As Exception
            SpendenResult.Success = False
            ' Any exception, including one from decryption or the network, becomes Success False
            ' with the full exception text.
            SpendenResult.ErrorText = ex.ToString
        End Try

        Return SpendenResult
    End Function

    ''' <summary>
    ''' Lists databox entries using the credentials carried in info rather than My.Settings. The
    ''' same login, call and logout order as SubmitSpende applies, and SessionID is written into
    ''' info.
    ''' </summary>
    Public Shared Function CheckDataBox(info As CheckSpende.UebermittlungInfo) As CheckSpende.Result
        Dim result As New CheckSpende.Result
        Try
            'Initialize Webservice
            Dim SpendenLoginWebsvc As New SpendenWebService.Session.sessionService

            'Link Login
            SpendenLoginWebsvc.Url = My.Settings.SpendenLoginWebLink

            '<Parameter Login>
            '<Teilnehmeridentifikation Datenübermittler aus My.Settings>

            If Len(info.Pin) > 12 Then
                ' The same 12-character PIN limit as in SubmitSpende, applied to info itself.
                info.Pin = info.Pin.Substring(0, 12)
            End If

            '<Parameter UploadSummary(XmlDaten)>

            Dim msg As String = String.Empty
            Dim status As Integer = 1
            'Login
            Dim sessionId = SpendenLoginWebsvc.login(info.TId, info.BenId, info.Pin, info.HerstellerId, status, msg)

            If status = 0 Then
                'Übergabe der SessionID
                info.SessionID = sessionId

                'Übergabe an das Spendenverwaltungstool
                Dim databoxWebsvc As New SpendenWebService.DataboxService.databoxService
                databoxWebsvc.Url = My.Settings.DataBoxWebLink

                'Laden der Einträge
                Dim message As String = String.Empty
                Dim dataList As New List(Of DataboxService.databoxListEntry)
                ' Data starts as an empty array, is passed as getDatabox's last argument and is
                ' read back as the entry list.
                Dim Data() As DataboxService.databoxListEntry = dataList.ToArray
                ' info.ErlTyp and the two timestamps from info are passed as the query criteria,
                ' each timestamp followed by True.
                Dim stat As Integer = databoxWebsvc.getDatabox(info.TId, info.BenId, info.SessionID, info.ErlTyp, info.TsZustVon, True, info.TsZustBis, True, message, Data)

                If stat = 0 Then
                    result.Success = True
                    ' A status of 0 with no entries still counts as success and leaves
                    ' DataBoxResultList empty.
                    If Data IsNot Nothing AndAlso Data.Count > 0 Then
                        result.DataBoxResultList.AddRange(Data)
                    End If
                Else
                    result.Success = False
                    result.ErrorText = CheckSpende.Result.GetErrorText(stat) & vbNewLine & message
                End If

                'Session Logout
                Try
                    Dim logoutMsg As String = String.Empty
                    ' Logout failures are ignored so they cannot override the databox outcome.
                    SpendenLoginWebsvc.logout(info.TId, info.BenId, info.SessionID, logoutMsg)
                Catch ex1 As Exception
                End Try

            Else
                result.Success = False
                result.ErrorText = CheckSpende.Result.GetErrorText(status) & vbNewLine & msg
            End If
        Catch ex As Exception
            result.Success = False
            result.ErrorText = ex.ToString
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Fetches the single databox entry identified by applkey and reads its content as an XML
    ''' response document. Success follows whether a MessageRefId text was found, while
    ''' DateiSuccess, DateiErrorCode and DateiErrorText carry the outcome stated inside the
    ''' document.
    ''' </summary>
    Public Shared Function CheckDataBoxDatei(info As CheckSpende.UebermittlungInfo, applkey As String) As CheckSpende.Result
        Dim result As New CheckSpende.Result
        Try
            'Initialize Webservice
            Dim SpendenLoginWebsvc As New SpendenWebService.Session.sessionService

            'Link Login
            SpendenLoginWebsvc.Url = My.Settings.SpendenLoginWebLink

            '<Parameter Login>
            '<Teilnehmeridentifikation Datenübermittler aus My.Settings>

            If Len(info.Pin) > 12 Then
                info.Pin = info.Pin.Substring(0, 12)
            End If

            '<Parameter UploadSummary(XmlDaten)>

            Dim msg As String = String.Empty
            Dim status As Integer = 1
            'Login
            Dim sessionId = SpendenLoginWebsvc.login(info.TId, info.BenId, info.Pin, info.HerstellerId, status, msg)

            If status = 0 Then
                'Übergabe der SessionID
                info.SessionID = sessionId

                'Übergabe an das Spendenverwaltungstool
                Dim databoxWebsvc As New SpendenWebService.DataboxService.databoxService
                databoxWebsvc.Url = My.Settings.DataBoxWebLink

                'Laden der Einträge
                Dim message As String = String.Empty
                Dim content As String = ""
                ' content starts empty and comes back filled by getDataboxEntry. When it stays
                ' empty, parsing is skipped and the result keeps its constructed values.
                Dim stat As Integer = databoxWebsvc.getDataboxEntry(info.TId, info.BenId, info.SessionID, applkey, message, content)

                If stat = 0 Then
                    If content <> String.Empty Then
                        ' The entry content is Base64. The decoded bytes are read as UTF-8 text
                        ' before parsing, and malformed Base64 or XML throws into the outer Catch.
                        Dim byteAnlage As Byte() = Convert.FromBase64String(content)
                        Dim str As String = System.Text.Encoding.UTF8.GetString(byteAnlage)

                        Dim xml As New XmlDocument
                        ' With XmlResolver set to Nothing, external DTDs and entities referenced
                        ' by the document are not fetched while loading.
                        xml.XmlResolver = Nothing
                        xml.LoadXml(str)

                        'Hier nur 1:1 möglich
                        'Siehe auch SZR-Validierungswebservice Fehlercodes für Rückschlüsse
                        Dim msgref = xml.GetElementsByTagName("MessageRefId") 'neue Spendeninfo/Anlassfall
                        ' Everything below depends on a MessageRefId element existing; without
                        ' one, the Info status is never read.
                        If msgref IsNot Nothing AndAlso msgref.Count > 0 Then
                            Dim infos = xml.GetElementsByTagName("Info") 'Erfolgsmeldung
                            If infos IsNot Nothing AndAlso infos.Count > 0 Then
                                ' Only the first Info element counts, compared in lower case, so
                                ' OK and ok both reach the first case.
                                Dim inf = infos(0).InnerText.ToLower
                                Select Case inf
                                    Case "ok"
                                        result.DateiSuccess = True
                                    Case "nok"
                                        result.DateiSuccess = False

                                        Dim chErr = xml.GetElementsByTagName("Error")
                                        If chErr IsNot Nothing AndAlso chErr.Count > 0 Then
                                            ' Collects the code and text children of the first
                                            ' Error element, each followed by a newline, so
                                            ' several pairs are joined line by line.
                                            For Each ch As XmlNode In chErr(0).ChildNodes
                                                Select Case ch.Name.ToLower
                                                    Case "code"
                                                        result.DateiErrorCode &= ch.InnerText.ToString & vbNewLine
                                                    Case "text"
                                                        result.DateiErrorText &= ch.InnerText.ToString & vbNewLine
                                                End Select
                                            Next
                                        End If
                                        ' If() turns Nothing into an empty string when nothing was
                                        ' collected, and TrimEnd removes the trailing CR and LF
                                        ' characters. For example, codes E1 and E2 become E1, a
                                        ' newline, then E2, with no final newline.
                                        result.DateiErrorCode = If(result.DateiErrorCode, "").TrimEnd(vbNewLine.ToCharArray)
                                        result.DateiErrorText = If(result.DateiErrorText, "").TrimEnd(vbNewLine.ToCharArray)
                                    Case "twok"
                                        result.DateiSuccess = False
                                        'https://finanzonline.bmf.gv.at/fon/ws/databoxNutzerdoku_SonderausgabenBPK.pdf Seite 42
                                        Dim chErrTwo = xml.GetElementsByTagName("SonderausgabenError")
                                        ' In the twok case the codes sit one level deeper: each
                                        ' error child of the first SonderausgabenError element
                                        ' adds its code and text.
                                        If chErrTwo IsNot Nothing AndAlso chErrTwo.Count > 0 Then
                                            For Each ch As XmlNode In chErrTwo(0).ChildNodes
                                                If ch.Name.ToLower = "error" Then
                                                    For Each tempChild As XmlNode In ch.ChildNodes
                                                        Select Case tempChild.Name.ToLower
                                                            Case "code"
                                                                result.DateiErrorCode &= tempChild.InnerText.ToString & vbNewLine
                                                            Case "text"
                                                                result.DateiErrorText &= tempChild.InnerText.ToString & vbNewLine
                                                        End Select
                                                    Next
                                                End If
                                            Next
                                        End If

                                        ' The same Nothing handling and trailing-newline trim as
                                        ' in the nok case.
                                        result.DateiErrorCode = If(result.DateiErrorCode, "").TrimEnd(vbNewLine.ToCharArray)
                                        result.DateiErrorText = If(result.DateiErrorText, "").TrimEnd(vbNewLine.ToCharArray)
                                    ' Any other Info value sets Success to False and a generic
                                    ' message, but Success is set again below from MsgRefID.
                                    Case Else
                                        'Unknown
                                        result.Success = False
                                        result.ErrorText = "Es ist ein Unbekannter Fehler aufgetreten!"
                                End Select
                            End If
                            ' The text of the first MessageRefId element becomes MsgRefID.
                            If msgref(0).Name.ToLower = "MessageRefId".ToLower Then
                                result.MsgRefID = msgref(0).InnerText
                            End If
                        End If

                        ' VB's <> treats Nothing like String.Empty, so a MsgRefID that was never
                        ' set counts as empty and gives Success False.
                        If result.MsgRefID <> String.Empty Then
                            result.Success = True
                        Else
                            result.Success = False
                        End If
                    End If
                Else
                    result.Success = False
                    result.ErrorText = CheckSpende.Result.GetErrorText(stat) & vbNewLine & message
                End If

                'Session Logout
                Try
                    Dim logoutMsg As String = String.Empty
                    SpendenLoginWebsvc.logout(info.TId, info.BenId, info.SessionID, logoutMsg)
                Catch ex1 As Exception
                End Try

            Else
                result.Success = False
                ' Login failures report the mapped login status plus the service message. No
                ' logout is attempted on this path.
                result.ErrorText = CheckSpende.Result.GetErrorText(status) & vbNewLine & msg
            End If
        Catch ex As Exception
            result.Success = False
            result.ErrorText = ex.ToString
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Matches the signature of the RemoteCertificateValidationCallback delegate and accepts a
    ''' server certificate only when the TLS handshake reported no policy errors.
    ''' </summary>
    Public Shared Function RemoteCertificateValidationCallback(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

End Class
