Imports System.Net.Sockets
Imports Spendenverwaltung
Imports Xunit

''' <summary>
''' Starts the stand-in of the SOAP services (stubs/SpendenSoapServer) on 127.0.0.1 with its own
''' register and account.
''' </summary>
Public Class SoapServerFixture
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly m_Server As Process

    Public Sub New()
        Dim l As New TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Dim register = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(register, {"Max;Mustermann;1980-05-01;1010", "Erika;Beispiel;1975-11-23;8010", "Eva;Doppelt;1990-01-01;", "Eva;Doppelt;1990-01-01;"})
        Dim exe = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/SpendenSoapServer/bin/Debug/net48/SpendenSoapServer.exe"))
        m_Server = Process.Start(New ProcessStartInfo("mono", """" & exe & """ --port " & Port & " --register """ & register & """ --account TID1:BEN1:geheim-01234") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim line = m_Server.StandardOutput.ReadLine()
        If line Is Nothing OrElse Not line.Contains("listening") Then Throw New Exception("stand-in did not start: " & line)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Server.Kill()
    End Sub
End Class

''' <summary>
''' Jobs S8-S10 through FMain against the running stand-in.
''' </summary>
Public Class WebJobTests
    Inherits FormTest
    Implements IClassFixture(Of SoapServerFixture)

    Public Sub New(server As SoapServerFixture)
        Dim url = "http://127.0.0.1:" & server.Port
        Settings.vbPkWebLink = url & "/szr"
        Settings.vbPkWebLinkTest = url & "/szr-test"
        Settings.SpendenLoginWebLink = url & "/session"
        Settings.SpendenWebLink = url & "/fileupload"
        Settings.DataBoxWebLink = url & "/databox"
        Settings.userId = "tester"
        Settings.cn = "Landesfeuerwehr"
        Settings.gvOuId = "Dienstleister der Landesfeuerwehr"
        Settings.ou = "EDV Abteilung"
        Settings.gvSecClass = "2"
        Settings.Bereich = "XERSB"
        Settings.BereichsNummer = "12"
        Settings.Fastnr_Fon_Tn = "123456789"
        Settings.Fastnr_Org = "123456789"
        Settings.tid = "TID1"
        Settings.benid = TORTERIO.Crypto.AESCrypto.EncryptByPassword("BEN1", "abcdef", "zyxwvu")
        Settings.pin = TORTERIO.Crypto.AESCrypto.EncryptByPassword("geheim-01234-ab", "abcdef", "zyxwvu") ' sent cut to 12 characters
    End Sub

    Private Function Field(uid As Guid, column As String) As String
        Dim t = Query("select UID, ifnull(" & column & ",'') as V from Spenden")
        Return t.Rows.Cast(Of DataRow).First(Function(r) CType(r("UID"), Guid) = uid)("V").ToString
    End Function

    <Fact>
    Public Sub S8_FetchVbPK_OneAndAll_StoresVbPKOrMappedError()
        Dim erika = AddDonation("Erika", "Beispiel", #11/23/1975#, 30, 2025, "8010")
        Dim max = AddDonation("Max", "Mustermann", #5/1/1980#, 50, 2025, "9999")
        Dim unknown = AddDonation("Nie", "Mand", #1/1/1960#, 10, 2025)
        Run(Sub() Form.bReload.PerformClick())

        Run(Sub() DoubleClickCell(Form.colBMI, GridRow(erika)))
        Assert.Contains("vbPK erfolgreich abgeholt!", Messages)
        Assert.NotEqual("", Field(erika, "vbPK"))
        Assert.Equal("", Field(max, "vbPK"))

        Messages.Clear()
        Run(Sub() Form.bGetvbPK.PerformClick())
        Assert.Equal({"Es sind Fehler beim Abholen der vbPK aufgetreten!"}, Messages)
        ' Max is found only by the retry without the (wrong) postcode
        Assert.NotEqual("", Field(max, "vbPK"))
        Assert.NotEqual(Field(erika, "vbPK"), Field(max, "vbPK"))
        Assert.Equal("", Field(unknown, "vbPK"))
        Assert.Equal(vbPK.Result.GetErrorText("F230"), Field(unknown, "VBPKERROR"))
        ' the failed first try for Max and the failure for the unknown person are logged
        Assert.Equal(2L, CLng(Query("select count(*) from Log where TYPE = 'BMI' and SUCCESS = 0 and STATUS = '" & vbPK.Result.GetErrorText("F230") & "'").Rows(0)(0)))
    End Sub
    <Fact>
    Public Sub S9_Submit_OneAndAll_StoresRefNr_WrongPinGivesMappedMessage()
        Dim one = AddDonation("Erika", "Beispiel", #11/23/1975#, 30, 2025)
        Dim all = AddDonation("Max", "Mustermann", #5/1/1980#, 50.5, 2025)
        DBLayer.SpendeSetvbPK(DBLayer.DataSource, one, "VBPK-ERIKA", False)
        DBLayer.SpendeSetvbPK(DBLayer.DataSource, all, "VBPK-MAX", False)
        Run(Sub() Form.bReload.PerformClick())

        Run(Sub() DoubleClickCell(Form.colBMF, GridRow(one)))
        Assert.Contains("Spende erfolgreich freigegeben!", Messages)
        Assert.Equal("1", Field(one, "DURCHGEFUEHRT"))
        Assert.Equal("0", Field(all, "DURCHGEFUEHRT"))

        Run(Sub() Form.bCommitAll.PerformClick())
        Assert.Equal("1", Field(all, "DURCHGEFUEHRT"))
        Assert.Matches("^\d{4}-\d{2}-\d{2}-\d{1,2}-\d{2}-\d{2}-\d{3}$", Field(all, "REFNR"))
        Assert.NotEqual("", Field(all, "MessageRefID"))

        Dim refused = AddDonation("Ida", "Alt", #1/1/1970#, 10, 2025)
        DBLayer.SpendeSetvbPK(DBLayer.DataSource, refused, "VBPK-IDA", False)
        Settings.pin = TORTERIO.Crypto.AESCrypto.EncryptByPassword("falsch", "abcdef", "zyxwvu")
        Messages.Clear()
        Run(Sub() Form.bCommitAll.PerformClick())
        Assert.Equal({"Es sind Fehler beim Freigeben der Spende aufgetreten!"}, Messages)
        Assert.Equal("0", Field(refused, "DURCHGEFUEHRT"))
        Assert.StartsWith(SpendenSubmit.Result.GetErrorText(-4), Field(refused, "ERROR"))
        ' an empty pin is refused the same way
        Settings.pin = ""
        Run(Sub() Form.bCommitAll.PerformClick())
        Assert.StartsWith(SpendenSubmit.Result.GetErrorText(-4), Field(refused, "ERROR"))
    End Sub

    <Fact>
    Public Sub S10_CheckConfirmations_AcceptedAndFaulty()
        Dim good = AddDonation("Erika", "Beispiel", #11/23/1975#, 30, 2025)
        Dim faulty = AddDonation("Max", "Mustermann", #5/1/1980#, 0, 2025)
        Dim notSent = AddDonation("Ida", "Alt", #1/1/1970#, 10, 2025)
        DBLayer.SpendeSetvbPK(DBLayer.DataSource, good, "VBPK-ERIKA", False)
        DBLayer.SpendeSetvbPK(DBLayer.DataSource, faulty, "VBPK-MAX", False)
        Run(Sub() Form.bReload.PerformClick())
        Run(Sub() Form.bCommitAll.PerformClick())
        Assert.Equal("1", Field(faulty, "DURCHGEFUEHRT"))

        Messages.Clear()
        Run(Sub() Form.bCheckBMF.PerformClick())
        Assert.Equal("1", Field(good, "BMFCHECK"))
        Assert.Equal("", Field(good, "BMFCHECKERROR"))
        Assert.Equal("0", Field(faulty, "BMFCHECK"))
        Assert.Contains("Betrag", Field(faulty, "BMFCHECKERROR"))
        Assert.Equal("0", Field(notSent, "BMFCHECK"))
        Assert.Single(Messages, Function(m) m.StartsWith("Fehlerhafte Spenden gefunden!"))
    End Sub

    <Fact>
    Public Sub S9_SubmissionXml_OrganisationNumberFromItsOwnSettingElseTheParticipants()
        Dim build = GetType(SpendenSubmit).GetMethods(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).
            Single(Function(m) m.Name = "GetSpendenXML" AndAlso m.GetParameters().Length = 5)
        Dim org = Function() XDocument.Parse(CStr(build.Invoke(Nothing, {"VBPK", 2025, 30.0, Guid.NewGuid(), "R1"}))).Root.Element("Info_Daten").Element("Fastnr_Org").Value
        Settings.Fastnr_Org = "987654321"
        Assert.Equal("987654321", org())
        Settings.Fastnr_Org = ""
        Assert.Equal("123456789", org())
        Settings.Fastnr_Org = "123456789"
    End Sub
End Class
