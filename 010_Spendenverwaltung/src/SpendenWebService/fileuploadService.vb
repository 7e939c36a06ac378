Imports System.Runtime.InteropServices
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

' SOAP client of the FinanzOnline file upload service.
Namespace Global.SpendenWebService.FileUpload

    <WebServiceBinding(Name:="fileuploadBinding", [Namespace]:=fileuploadService.NS)>
    Public Class fileuploadService
        Inherits SoapHttpClientProtocol

        Friend Const NS As String = "urn:spendenwebservice:fileupload"

        ''' <summary>
        ''' Uploads one file; 0 means accepted.
        ''' </summary>
        <SoapDocumentMethod(NS & "#upload", RequestNamespace:=NS, ResponseNamespace:=NS, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function upload(tid As String, benid As String, id As String, art As fileuploadRequestArt, uebermittlung As fileuploadRequestUebermittlung, data As String, <Out()> ByRef msg As String) As Integer
            Dim results() As Object = Me.Invoke("upload", New Object() {tid, benid, id, art, uebermittlung, data})
            msg = CType(results(1), String)
            Return CType(results(0), Integer)
        End Function
    End Class

    Public Enum fileuploadRequestArt
        Uebertragung_Zustaendiges_FA
    End Enum

    Public Enum fileuploadRequestUebermittlung
        <XmlEnum("T")> Testdaten
        <XmlEnum("E")> Echtdaten
    End Enum

End Namespace
