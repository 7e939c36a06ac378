' Stand-in for the outside SOAP services the donation program (010_Spendenverwaltung) calls:
' the SZR vbPK lookup (GetBPK), the FinanzOnline session service (login/logout), the file upload
' and the DataBox (getDatabox/getDataboxEntry). One HTTP server on 127.0.0.1 serves all four.
' It works from its input: persons come from a register file, the account from the command line,
' uploads are kept in memory and checked when the DataBox hands out their result.
' At start it also makes the client certificate (subject "...@spendentool") the program looks up
' in the user's certificate store, unless a valid one is there already.
'
' Start: mono SpendenSoapServer.exe [--port 8741] [--register register.txt] [--account tid:benid:pin]
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml.Linq

Public Module SoapServer

    Private ReadOnly SoapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private m_Register As New List(Of String())
    Private m_Account As String() = {"TID", "BENID", "PIN"}
    Private ReadOnly m_Sessions As New Dictionary(Of String, String)
    Private ReadOnly m_Uploads As New List(Of Upload)

    Private Class Upload
        Public ApplKey As String
        Public Tid As String
        Public Ts As DateTime
        Public Data As XDocument
    End Class

    Public Sub Main(args As String())
        Dim port As String = "8741"
        Dim register As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "register.txt")
        For i As Integer = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = args(i + 1)
                Case "--register" : register = args(i + 1)
                Case "--account" : m_Account = args(i + 1).Split(":"c)
            End Select
        Next
        For Each line In File.ReadAllLines(register)
            If line.Trim <> String.Empty Then m_Register.Add(line.Split(";"c))
        Next
        EnsureClientCertificate()

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("SpendenSoapServer listening on http://127.0.0.1:" & port & "/")
        While True
            Dim ctx = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
                Try
                    Reply(ctx, 500, Fault("Server", ex.Message, ""))
                Catch
                End Try
            End Try
        End While
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim doc = XDocument.Load(ctx.Request.InputStream)
        Dim body = doc.Root.Element(SoapNs + "Body")
        Dim op = body.Elements().First()
        Dim ns = op.Name.Namespace
        Console.WriteLine(op.Name.LocalName)
        Dim out As New List(Of Object)
        Select Case op.Name.LocalName
            Case "GetBPK"
                Dim faultCode As String = Nothing
                Dim result = GetBPK(doc, op, faultCode)
                If faultCode IsNot Nothing Then
                    Reply(ctx, 500, Fault(faultCode, "SZR: " & faultCode, ns.NamespaceName))
                    Return
                End If
                out.Add(New XElement(ns + "GetBPKResult", result(0)))
                For Each t In op.Elements().Where(Function(x) x.Name.LocalName = "Target")
                    out.Add(New XElement(ns + "FremdBPK", New XElement(ns + "BereichsKennung", Val(t, "BereichsKennung")),
                                         New XElement(ns + "FremdBPK", VbPk(Val(t, "BereichsKennung") & "|" & Val(t, "VKZ"), result(1)))))
                Next
            Case "login"
                Dim ok = Val(op, "tid") = m_Account(0) AndAlso Val(op, "benid") = m_Account(1) AndAlso Val(op, "pin") = m_Account(2)
                Dim id As String = ""
                If ok Then
                    id = Guid.NewGuid().ToString("N")
                    m_Sessions(id) = Val(op, "tid")
                End If
                out.Add(New XElement(ns + "loginResult", id))
                out.Add(New XElement(ns + "rc", If(ok, 0, -4)))
                out.Add(New XElement(ns + "msg", If(ok, "Login erfolgreich", "Teilnehmer, Benutzer oder PIN falsch")))
            Case "logout"
                Dim known = m_Sessions.Remove(Val(op, "id"))
                out.Add(New XElement(ns + "logoutResult", If(known, 0, -1)))
                out.Add(New XElement(ns + "msg", If(known, "Logout erfolgreich", "Session unbekannt")))
            Case "upload"
                Dim rc As Integer = 0
                Dim msg As String = "Datei übernommen"
                If Not SessionOk(op) Then
                    rc = -1 : msg = "Session ungültig"
                Else
                    Try
                        Dim data = XDocument.Parse(Val(op, "data"))
                        If data.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "MessageRefId")?.Value = String.Empty Then
                            rc = -3 : msg = "MessageRefId fehlt"
                        Else
                            m_Uploads.Add(New Upload With {.ApplKey = Guid.NewGuid().ToString("N"), .Tid = Val(op, "tid"), .Ts = Now, .Data = data})
                        End If
                    Catch ex As System.Xml.XmlException
                        rc = -3 : msg = "Datei ist kein gültiges XML: " & ex.Message
                    End Try
                End If
                out.Add(New XElement(ns + "uploadResult", rc))
                out.Add(New XElement(ns + "msg", msg))
            Case "getDatabox"
                Dim rc As Integer = 0
                Dim von = DateTime.Parse(Val(op, "ts_zust_von"))
                Dim bis = DateTime.Parse(Val(op, "ts_zust_bis"))
                If Not SessionOk(op) Then
                    rc = -1
                ElseIf von.Date < Today.AddDays(-31) Then
                    rc = -5
                ElseIf bis > von.AddDays(7).AddSeconds(1) Then
                    rc = -6
                End If
                out.Add(New XElement(ns + "getDataboxResult", rc))
                out.Add(New XElement(ns + "msg", If(rc = 0, "ok", "Abfrage abgelehnt")))
                If rc = 0 AndAlso Val(op, "erltyp") = "P" Then
                    For Each u In m_Uploads.Where(Function(x) x.Tid = m_Sessions(Val(op, "id")) AndAlso x.Ts >= von AndAlso x.Ts <= bis.AddSeconds(1))
                        out.Add(New XElement(ns + "result", New XElement(ns + "applkey", u.ApplKey)))
                    Next
                End If
            Case "getDataboxEntry"
                Dim u = m_Uploads.FirstOrDefault(Function(x) x.ApplKey = Val(op, "applkey"))
                Dim rc As Integer = If(Not SessionOk(op), -1, If(u Is Nothing OrElse u.Tid <> Val(op, "tid"), -3, 0))
                out.Add(New XElement(ns + "getDataboxEntryResult", rc))
                out.Add(New XElement(ns + "msg", If(rc = 0, "ok", "Eintrag nicht abrufbar")))
                If rc = 0 Then out.Add(New XElement(ns + "result", Convert.ToBase64String(Encoding.UTF8.GetBytes(CheckUpload(u).ToString()))))
            Case Else
                Reply(ctx, 500, Fault("Client", "Unbekannte Operation " & op.Name.LocalName, ""))
                Return
        End Select
        Reply(ctx, 200, New XElement(SoapNs + "Envelope", New XElement(SoapNs + "Body", New XElement(ns + (op.Name.LocalName & "Response"), out))))
    End Sub

    ''' <summary>
    ''' Looks the person up in the register. Returns {own bPK, person key}, or sets faultCode to the
    ''' SZR error code.
    ''' </summary>
    Private Function GetBPK(doc As XDocument, op As XElement, ByRef faultCode As String) As String()
        Dim roles = doc.Descendants().Where(Function(x) x.Name.LocalName = "role").Select(Function(x) CStr(x.Attribute("value")))
        If Not roles.Contains("szr-bpk-abfrage") Then faultCode = "F401" : Return Nothing
        If Val(op, "VKZ") = String.Empty OrElse Val(op, "BereichsKennung") = String.Empty Then faultCode = "F405" : Return Nothing
        If Not Val(op, "BereichsKennung").StartsWith("urn:publicid:gv.at:") Then faultCode = "F432" : Return Nothing
        Dim person = op.Elements().First(Function(x) x.Name.LocalName = "PersonInfo")
        Dim given = Desc(person, "GivenName"), family = Desc(person, "FamilyName"), dob = Desc(person, "DateOfBirth")
        Dim plz = Desc(person, "PostalCode")
        Dim birth As DateTime
        If Not DateTime.TryParseExact(dob, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, birth) Then faultCode = "F431" : Return Nothing
        If birth > Today Then faultCode = "F450" : Return Nothing
        Dim hits = m_Register.Where(Function(p) String.Equals(p(0), given, StringComparison.OrdinalIgnoreCase) AndAlso
                                        String.Equals(p(1), family, StringComparison.OrdinalIgnoreCase) AndAlso p(2) = dob AndAlso
                                        (plz = String.Empty OrElse p.Length < 4 OrElse p(3) = plz)).ToList
        If hits.Count = 0 Then faultCode = "F230" : Return Nothing
        If hits.Count > 1 Then faultCode = "F231" : Return Nothing
        Dim key = String.Join("|", hits(0).Take(3)).ToLowerInvariant
        Return {VbPk(Val(op, "BereichsKennung"), key), key}
    End Function

    Private Function VbPk(area As String, personKey As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(area & "|" & personKey)))
        End Using
    End Function

    ''' <summary>
    ''' Result file of one upload: ok, or nok with one Code/Text pair per fault found in the data.
    ''' </summary>
    Private Function CheckUpload(u As Upload) As XElement
        Dim errors As New List(Of XElement)
        Dim betrag As Double
        If Not Double.TryParse(Desc(u.Data.Root, "Betrag"), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, betrag) OrElse betrag <= 0 Then
            errors.Add(New XElement("Code", "E01")) : errors.Add(New XElement("Text", "Betrag fehlt oder ist nicht größer 0"))
        End If
        If Desc(u.Data.Root, "vbPK") = String.Empty Then
            errors.Add(New XElement("Code", "E02")) : errors.Add(New XElement("Text", "vbPK fehlt"))
        End If
        Dim jahr As Integer
        If Not Integer.TryParse(Desc(u.Data.Root, "Zeitraum"), jahr) OrElse jahr < 2000 OrElse jahr > Today.Year Then
            errors.Add(New XElement("Code", "E03")) : errors.Add(New XElement("Text", "Zeitraum ungültig"))
        End If
        If Desc(u.Data.Root, "Fastnr_Fon_Tn") = String.Empty Then
            errors.Add(New XElement("Code", "E04")) : errors.Add(New XElement("Text", "Fastnr_Fon_Tn fehlt"))
        End If
        Return New XElement("Ergebnis", New XElement("MessageRefId", Desc(u.Data.Root, "MessageRefId")),
                            New XElement("Info", If(errors.Count = 0, "ok", "nok")),
                            If(errors.Count = 0, Nothing, New XElement("Error", errors)))
    End Function

    Private Function SessionOk(op As XElement) As Boolean
        Return m_Sessions.ContainsKey(Val(op, "id")) AndAlso m_Sessions(Val(op, "id")) = Val(op, "tid")
    End Function

    Private Function Val(e As XElement, name As String) As String
        Dim c = e.Elements().FirstOrDefault(Function(x) x.Name.LocalName = name)
        Return If(c Is Nothing, String.Empty, c.Value)
    End Function

    Private Function Desc(e As XElement, name As String) As String
        Dim c = e.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = name)
        Return If(c Is Nothing, String.Empty, c.Value.Trim)
    End Function

    Private Function Fault(code As String, text As String, ns As String) As XElement
        Dim pfx As XNamespace = If(ns = String.Empty, SoapNs.NamespaceName, ns)
        Return New XElement(SoapNs + "Envelope", New XAttribute(XNamespace.Xmlns + "f", pfx.NamespaceName),
                            New XElement(SoapNs + "Body", New XElement(SoapNs + "Fault",
                                New XElement("faultcode", "f:" & code), New XElement("faultstring", text))))
    End Function

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, envelope As XElement)
        Dim bytes = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & envelope.ToString(SaveOptions.DisableFormatting))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    ''' <summary>
    ''' Puts a client certificate "CN=spendentool-lauf@spendentool" with its key into CurrentUser\My
    ''' and trusts it (CurrentUser\Root and, through cert-sync, Mono's new trust store), so the
    ''' program's lookup with validOnly finds it. Made for this run, never stored in the repository.
    ''' </summary>
    Private Sub EnsureClientCertificate()
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadWrite)
        If store.Certificates.Find(X509FindType.FindBySubjectName, "@spendentool", True).Count > 0 Then store.Close() : Return
        Dim subject = "CN=spendentool-lauf@spendentool"
        Dim rsa As New RSACryptoServiceProvider(2048)
        Dim monoSecurity = Reflection.Assembly.Load("Mono.Security, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756")
        Dim builder As Object = Activator.CreateInstance(monoSecurity.GetType("Mono.Security.X509.X509CertificateBuilder"), CByte(3))
        builder.SerialNumber = Guid.NewGuid().ToByteArray()
        builder.IssuerName = subject
        builder.SubjectName = subject
        builder.NotBefore = Now.AddDays(-1)
        builder.NotAfter = Now.AddDays(30)
        builder.SubjectPublicKey = rsa
        builder.Hash = "SHA256"
        Dim raw As Byte() = builder.Sign(rsa)
        Dim p12 As Object = Activator.CreateInstance(monoSecurity.GetType("Mono.Security.X509.PKCS12"))
        p12.Password = "lauf"
        p12.AddCertificate(Activator.CreateInstance(monoSecurity.GetType("Mono.Security.X509.X509Certificate"), raw))
        p12.AddPkcs8ShroudedKeyBag(rsa)
        store.Add(New X509Certificate2(CType(p12.GetBytes(), Byte()), "lauf", X509KeyStorageFlags.PersistKeySet))
        store.Close()
        Dim root As New X509Store(StoreName.Root, StoreLocation.CurrentUser)
        root.Open(OpenFlags.ReadWrite)
        root.Add(New X509Certificate2(raw))
        root.Close()
        Dim pem = Path.Combine(Path.GetTempPath(), "spendentool-lauf.pem")
        File.WriteAllText(pem, "-----BEGIN CERTIFICATE-----" & vbLf & Convert.ToBase64String(raw, Base64FormattingOptions.InsertLineBreaks) & vbLf & "-----END CERTIFICATE-----" & vbLf)
        Using p = Process.Start(New ProcessStartInfo("cert-sync", "--user """ & pem & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
        File.Delete(pem)
    End Sub

End Module
