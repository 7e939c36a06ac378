Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml.Serialization
Imports TORTERIO
Imports Xunit

''' <summary>
''' The library's non-UI jobs (T1-T11, T23, T24, T26, T27), driven the way the other parts call them.
''' </summary>
Public Class CoreTests

    Private Shared Function NewTempDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "torterio_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' T1: every call raises Log with its own level; Show* calls stay silent with message boxes off.
    <Fact>
    Public Sub T1_LogHandler_RaisesLevelPerCall()
        Dim levels As New List(Of LogHandler.LogLevel)
        Dim exceptions As New List(Of Exception)
        Dim h As LogHandler.LogEventHandler = Sub(l, a, s, m, t, ex)
                                                  levels.Add(l)
                                                  exceptions.Add(ex)
                                              End Sub
        Dim debugEx As New Exception("d")
        LogHandler.DisableMessageBoxes = True
        AddHandler LogHandler.Log, h
        Try
            LogHandler.ShowInfo(GetType(CoreTests), "info")
            LogHandler.LogDebug(GetType(CoreTests), "debug")
            LogHandler.LogError(GetType(CoreTests), "error", New Exception("x"))
            LogHandler.LogDebug(GetType(CoreTests), "debug", debugEx)
        Finally
            RemoveHandler LogHandler.Log, h
        End Try
        Assert.Equal({LogHandler.LogLevel.Info, LogHandler.LogLevel.Debug, LogHandler.LogLevel.Error, LogHandler.LogLevel.Debug}, levels.ToArray())
        ' The exception passed to LogDebug reaches the handlers.
        Assert.Same(debugEx, exceptions(3))
    End Sub

    ' T2: values set, saved to <name>.xml and loaded by a fresh service come back typed.
    <Fact>
    Public Sub T2_PropertyService_SaveLoadRoundTrip()
        Dim dir = NewTempDir()
        Dim changed As New List(Of String)
        Dim h As PropertyChangedEventHandler = Sub(s, e) changed.Add(e.Key)
        PropertyService.InitializeService(dir, dir, "Settings")
        AddHandler PropertyService.PropertyChanged, h
        PropertyService.Set(Of Integer)("Anzahl", 42)
        PropertyService.Set(Of Boolean)("Aktiv", True)
        PropertyService.Set(Of String)("Name", "Wien")
        PropertyService.Set(Of String)("Name", "Wien")
        RemoveHandler PropertyService.PropertyChanged, h
        PropertyService.Save()
        Assert.True(File.Exists(Path.Combine(dir, "Settings.xml")))

        PropertyService.InitializeService(dir, dir, "Settings")
        Assert.Equal("", PropertyService.Get("Name"))
        PropertyService.Load()
        Assert.Equal(42, PropertyService.Get(Of Integer)("Anzahl", 0))
        Assert.True(PropertyService.Get(Of Boolean)("Aktiv", False))
        Assert.Equal("Wien", PropertyService.Get("Name"))
        Assert.Equal(7, PropertyService.Get(Of Integer)("Fehlt", 7))
        Assert.Equal({"Anzahl", "Aktiv", "Name"}, changed.ToArray())
    End Sub

    ' T3
    <Fact>
    Public Sub T3_SessionService_SetGetRemove()
        Dim seen As New List(Of SessionValueChangedEventArgs)
        Dim h As SessionValueChangedEventHandler = Sub(s, e) seen.Add(e)
        SessionService.InitializeService()
        AddHandler SessionService.SessionValueChanged, h
        SessionService.Set("FormX", "User", "anna")
        SessionService.Set("User", "bernd")
        SessionService.Remove("User")
        RemoveHandler SessionService.SessionValueChanged, h
        Assert.Null(SessionService.Get("User"))
        Assert.Equal("anna", seen(1).OldValue)
        Assert.Equal("FormX", seen(0).Sender)
    End Sub

    ' T4: AES by password (010) and by derived key (002), RSA files with password, RSA+AES, signature.
    <Fact>
    Public Sub T4_Crypto_RoundTrips()
        Dim cipher = Crypto.AESCrypto.EncryptByPassword("Spende 100 €", "pw", "salzsalz")
        Assert.Equal("Spende 100 €", Crypto.AESCrypto.DecryptByPassword(cipher, "pw", "salzsalz"))
        Dim key = Convert.ToBase64String(Crypto.PasswordDeriveBytes.DeriveBytes(32, "kpw", "ksalt"))
        Assert.Equal("geheim", Crypto.AESCrypto.Decrypt(Crypto.AESCrypto.Encrypt("geheim", key), key))

        Dim dir = NewTempDir()
        Dim priv = Path.Combine(dir, "priv.xml"), pub = Path.Combine(dir, "pub.xml")
        Assert.True(Crypto.RSABase.GenerateKeys(1024, priv, "kennwort", pub))
        Dim longText = New String("x"c, 500)
        Assert.Equal(longText, Crypto.RSAAESCrypto.Decrypt(Crypto.RSAAESCrypto.Encrypt(longText, pub), priv, "kennwort"))
        Dim signature = New Crypto.RSASign(priv, "kennwort").Sign("Beleg 1")
        Assert.True(New Crypto.RSASign(pub).Verify("Beleg 1", signature))
        Assert.False(New Crypto.RSASign(pub).Verify("Beleg 2", signature))
        Dim md5 = System.Security.Cryptography.MD5.Create().ComputeHash(Encoding.Unicode.GetBytes("abc"))
        Assert.Equal(Convert.ToBase64String(md5), Crypto.MD5.MD5Hash("abc"))
    End Sub

    ' T4: a private key file with a wrong password is no valid key.
    <Fact>
    Public Sub T4_RSAKey_WrongPasswordIsInvalid()
        Dim dir = NewTempDir(), priv = Path.Combine(dir, "priv.xml")
        Assert.True(Crypto.RSABase.GenerateKeys(1024, priv, "kennwort", Path.Combine(dir, "pub.xml")))
        Assert.False(Crypto.RSABase.isAValidKey(priv, "falsch", True))
    End Sub

    Public Class Adresse
        Public Property Strasse As String
        Public Property Nr As Integer
    End Class

    Public Class Person
        Public Property Name As String
        Public Property Alter As Integer
        Public Property Adresse As Adresse
        Public Property Kinder As List(Of Adresse)
    End Class

    Public Class Ablage
        Public Property Name As String
        Public Property Eintraege As ArrayList
    End Class

    Public Class Markiert
        <XmlAttribute("nm")>
        Public Property Name As String
        Public Property Wert As Double
    End Class

    Public Class Zaehler
        Public Property Klein As Short
        Public Property Port As UShort
        Public Property Gross As ULong
        Public ReadOnly Property Naechster As Integer
            Get
                Return Klein + 1
            End Get
        End Property
    End Class

    ' T5: object -> XML -> object, nested object and list included; attribute names from metadata.
    <Fact>
    Public Sub T5_Serializer_RoundTripAndAttributeNames()
        Dim p As New Person With {.Name = "Eva", .Alter = 33, .Adresse = New Adresse With {.Strasse = "Ring", .Nr = 1},
                                  .Kinder = New List(Of Adresse) From {New Adresse With {.Strasse = "A", .Nr = 2}}}
        Dim ms As New MemoryStream()
        SerializerFacade.Serialize(p, ms)
        ms.Position = 0
        Dim back = SerializerFacade.Deserialize(Of Person)(ms)
        Assert.Equal("Eva", back.Name)
        Assert.Equal(33, back.Alter)
        Assert.Equal("Ring", back.Adresse.Strasse)
        Assert.Equal(2, back.Kinder(0).Nr)

        Dim xml = SerializerFacade.SerializeWithAttributeInformation(New Markiert With {.Name = "n1", .Wert = 2}).ToString()
        Assert.Contains("nm=""n1""", xml)
        Assert.StartsWith("<Markiert", xml)

        ' A non-generic list is written as a list of its items.
        Dim ablage = SerializerFacade.SerializeBasic(New Ablage With {.Name = "Ordner", .Eintraege = New ArrayList From {New Adresse With {.Strasse = "B", .Nr = 3}}}).ToString()
        Assert.Contains("<Eintraege><Adresse Strasse=""B""", ablage)
    End Sub

    ' T5: a text with XML's special characters and umlauts comes back from the round trip,
    ' through the stream and through the string overload.
    <Fact>
    Public Sub T5_Serializer_SpecialCharacters()
        Dim ms As New MemoryStream()
        SerializerFacade.Serialize(New Adresse With {.Strasse = "Müller & Söhne <""7"">"}, ms)
        ms.Position = 0
        Dim xml = New StreamReader(ms).ReadToEnd()
        ms.Position = 0
        Assert.Equal("Müller & Söhne <""7"">", SerializerFacade.Deserialize(Of Adresse)(ms).Strasse)
        Assert.Equal("Müller & Söhne <""7"">", SerializerFacade.Deserialize(Of Adresse)(xml).Strasse)
    End Sub

    ' T5: Short, UShort and ULong values come back from the round trip; a read-only property is
    ' written and left alone when reading.
    <Fact>
    Public Sub T5_Serializer_ShortAndUnsignedNumbers()
        Dim ms As New MemoryStream()
        SerializerFacade.Serialize(New Zaehler With {.Klein = -5, .Port = 50000, .Gross = 18000000000000000000UL}, ms)
        ms.Position = 0
        Dim back = SerializerFacade.Deserialize(Of Zaehler)(ms)
        Assert.Equal(CShort(-5), back.Klein)
        Assert.Equal(CUShort(50000), back.Port)
        Assert.Equal(18000000000000000000UL, back.Gross)
    End Sub

    ' T6
    <Fact>
    Public Sub T6_XmlHelpers_ToDataSetAndXPath()
        Dim xml = "<r><a id=""1"" name=""x""/><a id=""2"" name=""y""/></r>"
        Dim ds = XMLTools.XmlHelpers.ToDataSet(xml)
        Assert.Equal(2, ds.Tables(0).Rows.Count)
        Assert.Equal("y", ds.Tables(0).Rows(1)("name"))
        Dim root = XMLTools.XmlHelpers.GetElements(xml)
        Assert.Equal("r", root.Name)
        Assert.Equal(2, root.ChildElements.Count)
        Assert.Equal("<root><a id=""2"" name=""y"" /></root>", XMLTools.XmlHelpers.GetElementString("//a[@id='2']", xml))
    End Sub

    ' T7
    <Fact>
    Public Sub T7_ScriptHost_RunsPython()
        Dim host As New Scripting.Irony.ScriptHost(Scripting.Irony.ScriptHost.ScriptLanguage.IronPython)
        host("basis") = 6
        host.RunScript("x = basis * 7" & vbLf & "print('fertig')", Scripting.Irony.ScriptHost.SourceKind.Statements)
        Assert.Equal(42, host("x"))
        Assert.Contains("fertig", host.OutputStream.OutputText)
        Assert.Equal(5, host.EvalExpression("2 + 3"))
    End Sub

    ' T8: C# snippets, static (compiling with a warning, an unused variable) and instance with a user object; a VB snippet.
    <Fact>
    Public Sub T8_CompileEngine_RunsCSharp()
        Dim engine As New DynamicCompileAndRun.CompileEngine("public static int Add(int a, int b) { int unused = 0; return a + b; }", DynamicCompileAndRun.LanguageType.CSharp, "Add", False, True)
        Assert.Equal(5, engine.RunStatic(New Object() {2, 3}))
        Dim inst As New DynamicCompileAndRun.CompileEngine("public string Greet() { return ""Hallo "" + Kunde; }", DynamicCompileAndRun.LanguageType.CSharp, "Greet", False, True)
        inst.UserObjects("Kunde") = "Eva"
        Assert.Equal("Hallo Eva", inst.RunInstance(New Object() {}))
        ' VB snippets go through Mono's VBCodeProvider, i.e. "vbnc" on PATH (stubs/vbnc hands on to Roslyn).
        Dim vb As New DynamicCompileAndRun.CompileEngine("Public Shared Function Mal(a As Integer, b As Integer) As Integer" & vbLf & "Return a * b" & vbLf & "End Function",
                                                        DynamicCompileAndRun.LanguageType.VB, "Mal", False, True)
        Assert.Equal(12, vb.RunStatic(New Object() {3, 4}))
    End Sub

    ' T8: a snippet that does not compile is reported as a compile error.
    <Fact>
    Public Sub T8_CompileEngine_ReportsCompileError()
        Dim engine As New DynamicCompileAndRun.CompileEngine("public static int Add(int a) { return a + ; }", DynamicCompileAndRun.LanguageType.CSharp, "Add", False, True)
        Dim ex = Assert.Throws(Of Exception)(Function() engine.RunStatic(New Object() {1}))
        Assert.Contains("Compile Error", ex.Message)
    End Sub

    ' T9
    <Fact>
    Public Sub T9_Utilities()
        Dim pa As New Utilites.PathAnalyser With {.PathAFile = "C:\daten\archiv\bericht.tar.gz"}
        Assert.Equal("bericht.tar.gz", pa.File)
        Assert.Equal("C:\daten\archiv\", pa.Path)
        pa.PathAFile = "C:\daten\neu.txt"
        Assert.Equal("neu", pa.FileExtLess)
        ' Nothing of the path before stays: no drive, no directories.
        pa.PathAFile = "musik\lied.txt"
        Assert.Equal("musik\", pa.Path)
        pa.PathAFile = "lied.txt"
        Assert.Null(pa.Path)
        ' A dot in a directory starts no extension; extensions may hold digits.
        pa.PathAFile = "C:\musik\alt.2020\lied.mp3"
        Assert.Equal("C:\musik\alt.2020\", pa.Path)
        Assert.Equal("lied.mp3", pa.File)
        ' The server of a UNC path is its drive only; directory names may hold spaces or one letter.
        pa.PathAFile = "\\server\Eigene Dateien\a\f.txt"
        Assert.Equal("\\server\Eigene Dateien\a\", pa.Path)
        Assert.True(Utilites.M_Utilities.CheckString("Feld_1"))
        Assert.False(Utilites.M_Utilities.CheckString("_Feld"))
        Assert.Equal(12.5, Utilites.M_Utilities.MyVal("Raum 12.50 m, Tür 3"))
        Assert.Equal(3.0, Utilites.M_Utilities.MyVal("Raum 12.50 m, Tür 3", 1))
        Assert.Equal(0.0, Utilites.M_Utilities.MyVal("Raum 12.50 m, Tür 3", 2))
        Assert.Equal(Path.Combine("a", "b", "c"), Utilites.FileUtility.Combine("a", "b", "c"))
    End Sub

    ' T10
    <Fact>
    Public Sub T10_Parsers()
        Assert.True(New Parsers.IntParser().Parse("12"))
        Assert.False(New Parsers.IntParser("x", False).Parse(""))
        Assert.False(New Parsers.DoubleParser().Parse("abc"))
        Assert.True(New Parsers.DateParser().Parse(New Date(2024, 2, 29).ToString()))
        Assert.False(New Parsers.DateParser().Parse("31.02.abc"))
    End Sub

    ' T11: point/rectangle geometry and the "x; y" converter the property grids use.
    <Fact>
    Public Sub T11_Geometry()
        Dim pt As New TORTERIOGeometrics.TORTERIOPoint(1, 2)
        Assert.False(pt = Nothing)
        Assert.True(pt = New TORTERIOGeometrics.TORTERIOPoint(1, 2, 0, 90))
        Dim rect As New TORTERIOGeometrics.TORTERIORectangle(0, 0, 4, 3)
        Assert.Equal(4, rect.Width)
        Assert.Equal(4, rect.ToPointArray().Length)
        Dim conv As New TypeConverters.TORTERIOPointConverter()
        Dim parsed = CType(conv.ConvertFrom(Nothing, Globalization.CultureInfo.CurrentCulture, "3; 4"), TORTERIOGeometrics.TORTERIOPoint)
        Assert.Equal(4.0, parsed.Y)
        Dim ex = Assert.Throws(Of ArgumentException)(Function() conv.ConvertFrom(Nothing, Nothing, "drei"))
        Assert.Contains("TORTERIOPoint", ex.Message)
    End Sub

    ' T11: the rectangle's edges as lines, bottom, right, top, left.
    <Fact>
    Public Sub T11_Rectangle_ToLineArray()
        Dim lines = New TORTERIOGeometrics.TORTERIORectangle(0, 0, 4, 3).ToLineArray()
        Assert.Equal(4, lines.Length)
        Assert.True(lines(1)(1) = New TORTERIOGeometrics.TORTERIOPoint(4, 3))
        Assert.True(lines(3)(1) = New TORTERIOGeometrics.TORTERIOPoint(0, 0))
    End Sub

    ' T23
    <Fact>
    Public Sub T23_Trace_WritesToFile()
        Dim file1 = Path.Combine(NewTempDir(), "trace.log")
        TORTERIOTrace.InitListener(file1)
        TORTERIOTrace.WriteLine("Spur 1")
        Using r As New StreamReader(New FileStream(file1, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Assert.Contains("Spur 1", r.ReadToEnd())
        End Using
    End Sub

    ' T24: a mail through SMTPClient to an SMTP server on 127.0.0.1 started by the test.
    <Fact>
    Public Sub T24_SmtpClient_SendsMail()
        ' SMTPClient takes the port as Short, so the server listens below 32768.
        Dim listener As TcpListener = Nothing, port As Integer
        For port = 20025 To 32000 Step 97
            Try
                listener = New TcpListener(IPAddress.Loopback, port)
                listener.Start()
                Exit For
            Catch ex As SocketException
            End Try
        Next
        Dim received As New StringBuilder()
        Dim server = Threading.Tasks.Task.Run(
            Sub()
                ' Two sessions: the mail, then a reconnect after QUIT.
                For session = 1 To 2
                    Using c = listener.AcceptTcpClient(), s = c.GetStream(), r As New StreamReader(s, Encoding.ASCII), w As New StreamWriter(s, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                        w.WriteLine("220 test")
                        Dim inData = False
                        Do
                            Dim line = r.ReadLine()
                            If line Is Nothing Then Exit Do
                            received.AppendLine(line)
                            If inData Then
                                If line = "." Then inData = False : w.WriteLine("250 ok")
                            ElseIf line = "DATA" Then
                                inData = True : w.WriteLine("354 go")
                            ElseIf line = "AUTH LOGIN" Then
                                w.WriteLine("334 VXNlcm5hbWU6")
                            ElseIf line = "QUIT" Then
                                w.WriteLine("221 bye") : Exit Do
                            Else
                                w.WriteLine("250 ok")
                            End If
                        Loop
                    End Using
                Next
            End Sub)
        Dim client As New NET.POP3.SMTPClient("127.0.0.1", "user", "pw", CShort(port))
        Assert.True(client.Connect())
        Assert.True(client.AuthLogin())
        ' Spaces around the addresses and a trailing ";" are left out of the envelope.
        Dim mail As New NET.POP3.EMail With {.From = "a@example.org", .To = "b@example.org; c@example.org;", .Cc = " d@example.org", .Subject = "Grüße", .Body = "Hallo Welt"}
        Assert.Equal(1, client.SendMail(mail))
        Assert.True(client.Quit())
        ' The same client connects again after QUIT.
        Assert.True(client.Connect())
        Assert.True(client.Quit())
        server.Wait(5000)
        listener.Stop()
        Dim text = received.ToString()
        Assert.Equal({"MAIL FROM:<a@example.org>", "RCPT TO:<b@example.org>", "RCPT TO:<c@example.org>", "RCPT TO:<d@example.org>"}, text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("MAIL") OrElse l.StartsWith("RCPT")).ToArray())
        Assert.Contains("SMTP-Client: ", text)
        Assert.True(text.Contains(Convert.ToBase64String(Encoding.UTF8.GetBytes("Hallo Welt"))), text)
    End Sub

    ' T26: the search contracts' own classes.
    <Fact>
    Public Sub T26_SearchContracts()
        Dim t As New DataTable()
        t.Columns.Add("Name")
        t.Rows.Add("Raum 1")
        Dim element As New Search.RKVElement("Tür", "R1")
        Dim entry As New Search.SearchResultEntryForDataRow(t.Rows(0), element)
        Assert.Equal("Raum 1", entry.GetValue("Name"))
        Assert.Same(element, entry.AssociatedElements.Single())
    End Sub

    ' T27
    <Fact>
    Public Sub T27_PropertyValue_ToJson()
        Dim pv As New PropertyValue("Breite", CObj(12.5), "Breite", "Geometrie", "Breite in m", "System.Double")
        Dim json = Newtonsoft.Json.Linq.JObject.Parse(pv.ToJson())
        Assert.Equal("Geometrie", CStr(json("Category")))
        Assert.Equal(12.5, CDbl(json("Value")))
    End Sub
End Class
