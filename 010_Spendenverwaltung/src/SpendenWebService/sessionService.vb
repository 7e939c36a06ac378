Imports System.Runtime.InteropServices
Imports System.Web.Services
Imports System.Web.Services.Protocols

' SOAP client of the FinanzOnline session service (login/logout).
Namespace Global.SpendenWebService.Session

    <WebServiceBinding(Name:="sessionBinding", [Namespace]:=sessionService.NS)>
    Public Class sessionService
        Inherits SoapHttpClientProtocol

        Friend Const NS As String = "urn:spendenwebservice:session"

        ''' <summary>
        ''' Returns the session id; rc 0 means logged in, msg holds the service's text.
        ''' </summary>
        <SoapDocumentMethod(NS & "#login", RequestNamespace:=NS, ResponseNamespace:=NS, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function login(tid As String, benid As String, pin As String, herstellerid As String, <Out()> ByRef rc As Integer, <Out()> ByRef msg As String) As String
            Dim results() As Object = Me.Invoke("login", New Object() {tid, benid, pin, herstellerid})
            rc = CType(results(1), Integer)
            msg = CType(results(2), String)
            Return CType(results(0), String)
        End Function

        <SoapDocumentMethod(NS & "#logout", RequestNamespace:=NS, ResponseNamespace:=NS, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function logout(tid As String, benid As String, id As String, <Out()> ByRef msg As String) As Integer
            Dim results() As Object = Me.Invoke("logout", New Object() {tid, benid, id})
            msg = CType(results(1), String)
            Return CType(results(0), Integer)
        End Function
    End Class

End Namespace
