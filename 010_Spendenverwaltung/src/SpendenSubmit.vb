' Builds a donation message from an XML template and submits it through WebSoap.SubmitSpende,
' returning a Result whose Success flag and error text describe the outcome. SpendeFreigeben calls
' the short GetSpendenXML overload. That overload fills the sender numbers, timestamp and fixed
' message kind and type, then calls the long overload, which substitutes each #Name# placeholder
' in the resource text. Failures at either stage are logged through DBLayer.Log rather than
' thrown.
Imports SpendenWebService

Public Class SpendenSubmit

    ''' <summary>
    ''' Any exception from building or submitting is caught, and the returned Result then has
    ''' Success False and the full exception text, so callers only need to check Success or IsError.
    ''' Without an exception the Result is the one WebSoap.SubmitSpende returned.
    ''' </summary>
    Public Shared Function SpendeFreigeben(uid As Guid, vbPK As String, betrag As Double, spendenJahr As Integer, ByRef messageRefId As Guid, refNR As String) As Result
        Dim res As New Result
        Try
            res = WebSoap.SubmitSpende(GetSpendenXML(vbPK, spendenJahr, betrag, messageRefId, refNR))
        Catch ex As Exception
            res.Success = False
            res.ErrorText = ex.ToString()
            DBLayer.Log("Fehler beim Übermitteln der Spende!", "SpendeFreigeben", ex, DBLayer.LogType.Info, True)
        End Try
        Return res
    End Function
    Private Shared Function GetSpendenXML(vbPk As String, spendenJahr As Integer, spendenBetrag As Double, messageRefId As Guid, refNR As String)
        ' Fastnr_Fon_Tn and Fastnr_Org come from their own settings; an empty Fastnr_Org (its
        ' default) takes the participant's number, as the organisation submitting for itself has
        ' the same one. The "s" format gives local time as yyyy-MM-ddTHH:mm:ss with no offset. The
        ' year and amount are turned into strings using the current culture.
        Return GetSpendenXML(My.Settings.Fastnr_Fon_Tn, If(My.Settings.Fastnr_Org = String.Empty, My.Settings.Fastnr_Fon_Tn, My.Settings.Fastnr_Org), messageRefId, Now.ToString("s"), UebermittlungsArt.FF, spendenJahr, Uebermittlungs_Typ.E, refNR, spendenBetrag, vbPk)
    End Function
    ''' <summary>
    ''' Fills the SpendenXML resource template by plain text replacement. String.Replace with a
    ''' Nothing value removes the placeholder, so a missing RefNr, for example, leaves nothing in
    ''' its place. On any exception it logs and returns an empty string.
    ''' </summary>
    Private Shared Function GetSpendenXML(Fastnr_Fon_Tn As String, Fastnr_Org As String, MessageRefId As Guid, Timestamp As String, Uebermittlungsart As UebermittlungsArt, Zeitraum As String, Uebermittlungs_Typ As Uebermittlungs_Typ, RefNr As String, Betrag As String, vbPK As String) As String
        Dim xml As String = String.Empty
        Try

            xml = My.Resources.SpendenXML
            xml = xml.Replace("#Fastnr_Fon_Tn#", Fastnr_Fon_Tn)
            xml = xml.Replace("#Fastnr_Org#", Fastnr_Org)
            xml = xml.Replace("#MessageRefId#", MessageRefId.ToString())
            xml = xml.Replace("#Timestamp#", Timestamp)
            ' Enum ToString yields the member name, e.g. FF, not the za:FF name from its XmlEnum
            ' attribute, which only XmlSerializer uses.
            xml = xml.Replace("#Uebermittlungsart#", Uebermittlungsart.ToString())
            xml = xml.Replace("#Zeitraum#", Zeitraum)
            xml = xml.Replace("#Uebermittlungs_Typ#", Uebermittlungs_Typ.ToString())
            xml = xml.Replace("#RefNr#", RefNr)
            ' Betrag arrives as the culture-formatted amount, and swapping comma for dot gives a
            ' dot decimal: 1234.5 formatted under German culture as 1234,5 becomes 1234.5. Default
            ' Double formatting adds no group separators, so only the decimal mark is affected.
            xml = xml.Replace("#Betrag#", Betrag.Replace(",", "."))
            xml = xml.Replace("#vbPK#", vbPK)
        Catch ex As Exception
            DBLayer.Log("Fehler beim Spenden.XML Erstellen!", "GetSpendenXML", ex, DBLayer.LogType.Info, True)
            xml = String.Empty
        End Try
        Return xml
    End Function
    ''' <summary>
    ''' Outcome of a submission. Success starts False in every constructor chain, and IsError is
    ''' always its negation, so an untouched Result reads as a failure.
    ''' </summary>
    Public Class Result
        Public Property ErrorCode As String
        Public Property ErrorText As String
        Public ReadOnly Property IsError As Boolean
            Get
                Return Not Success
            End Get
        End Property
        Public Property Success As Boolean
        Public Sub New()
            Success = False
        End Sub
        Public Sub New(status As Boolean)
            Me.New()
            Success = status
        End Sub
        Public Sub New(status As Boolean, errorCode As String, errorText As String)
            Me.New(status)
            Me.ErrorCode = errorCode
            Me.ErrorText = errorText
        End Sub
        ''' <summary>
        ''' Maps the web service's numeric return codes to German messages. 0 is the only success
        ''' code, -1 to -7 are specific failures, and any other value gets the generic unknown-error
        ''' text.
        ''' </summary>
        Public Shared Function GetErrorText(errorCode As Integer) As String
            Dim ErrorText As String = ""
            Select Case errorCode
                Case 0
                    ErrorText = "Aufruf ok"
                Case -1
                    ErrorText = "Die Session ID ist ungültig oder abgelaufen."
                Case -2
                    ErrorText = "Der Aufruf des Webservices ist derzeit wegen Wartungsarbeiten nicht möglich."
                Case -3
                    ErrorText = "Es ist ein technischer Fehler aufgetreten."
                Case -4
                    ErrorText = "Die übermittelten Zugangsdaten sind ungültig."
                Case -5
                    ErrorText = "Benutzer nach mehreren Fehlversuchen gesperrt"
                Case -6
                    ErrorText = "Der Benutzer ist gesperrt"
                Case -7
                    ErrorText = "Der Benutzer ist kein Webservice-User"
                Case Else
                    ErrorText = "Es ist ein unbekannter Fehler aufgetreten!"
            End Select
            Return ErrorText
        End Function
    End Class
    Public Class UebermittlungInfo
        Public Property TId As String
        Public Property BenId As String
        Public Property SessionID As String
        Public Property Pin As String
        Public Property HerstellerId As String
        Public Property Art As FileUpload.fileuploadRequestArt
        Public Property Uebermittlung As FileUpload.fileuploadRequestUebermittlung

        ''' <summary>
        ''' Defaults the transmission to Echtdaten, so callers must set Uebermittlung explicitly for
        ''' any other mode.
        ''' </summary>
        Public Sub New()
            Uebermittlung = FileUpload.fileuploadRequestUebermittlung.Echtdaten
        End Sub
    End Class
    Public Enum UebermittlungsArt
        <Xml.Serialization.XmlEnum("za:KK")> KK
        <Xml.Serialization.XmlEnum("za:SO")> SO
        <Xml.Serialization.XmlEnum("za:FW")> FW
        <Xml.Serialization.XmlEnum("za:NT")> NT
        <Xml.Serialization.XmlEnum("za:SN")> SN
        <Xml.Serialization.XmlEnum("za:SG")> SG
        <Xml.Serialization.XmlEnum("za:UN")> UN
        <Xml.Serialization.XmlEnum("za:MÖ")> MÖ
        <Xml.Serialization.XmlEnum("za:MP")> MP
        <Xml.Serialization.XmlEnum("za:FF")> FF
        <Xml.Serialization.XmlEnum("za:KR")> KR
        <Xml.Serialization.XmlEnum("za:PA")> PA
        <Xml.Serialization.XmlEnum("za:SE")> SE
        <Xml.Serialization.XmlEnum("za:ZG")> ZG
        <Xml.Serialization.XmlEnum("za:SV")> SV
        <Xml.Serialization.XmlEnum("za:ZI")> ZI
    End Enum
    Public Enum Uebermittlungs_Typ
        <Xml.Serialization.XmlEnum("za:E")> E
        <Xml.Serialization.XmlEnum("za:A")> A
        <Xml.Serialization.XmlEnum("za:S")> S
    End Enum
End Class
