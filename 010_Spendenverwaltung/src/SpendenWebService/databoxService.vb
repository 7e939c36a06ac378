Imports System.Runtime.InteropServices
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

' SOAP client of the FinanzOnline DataBox service (list and fetch entries).
Namespace Global.SpendenWebService.DataboxService

    <WebServiceBinding(Name:="databoxBinding", [Namespace]:=databoxService.NS)>
    Public Class databoxService
        Inherits SoapHttpClientProtocol

        Friend Const NS As String = "urn:spendenwebservice:databox"

        <SoapDocumentMethod(NS & "#getDatabox", RequestNamespace:=NS, ResponseNamespace:=NS, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function getDatabox(tid As String, benid As String, id As String, erltyp As String, ts_zust_von As Date, ts_zust_vonSpecified As Boolean, ts_zust_bis As Date, ts_zust_bisSpecified As Boolean,
                                   <Out()> ByRef msg As String, <Out(), XmlElement("result")> ByRef result() As databoxListEntry) As Integer
            Dim results() As Object = Me.Invoke("getDatabox", New Object() {tid, benid, id, erltyp, ts_zust_von, ts_zust_vonSpecified, ts_zust_bis, ts_zust_bisSpecified})
            msg = CType(results(1), String)
            result = CType(results(2), databoxListEntry())
            Return CType(results(0), Integer)
        End Function

        ''' <summary>
        ''' result is the entry's file as Base64.
        ''' </summary>
        <SoapDocumentMethod(NS & "#getDataboxEntry", RequestNamespace:=NS, ResponseNamespace:=NS, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function getDataboxEntry(tid As String, benid As String, id As String, applkey As String, <Out()> ByRef msg As String, <Out()> ByRef result As String) As Integer
            Dim results() As Object = Me.Invoke("getDataboxEntry", New Object() {tid, benid, id, applkey})
            msg = CType(results(1), String)
            result = CType(results(2), String)
            Return CType(results(0), Integer)
        End Function
    End Class

    Public Class databoxListEntry
        Public applkey As String
    End Class

End Namespace
