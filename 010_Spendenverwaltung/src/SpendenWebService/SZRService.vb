Imports System.Runtime.InteropServices
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

' SOAP client of the SZR service (vbPK lookup), GetBPK with the PVP security header.
Namespace Global.SpendenWebService.vbPKWebService

    <WebServiceBinding(Name:="SZRBinding", [Namespace]:=SZRService.NS)>
    Public Class SZRService
        Inherits SoapHttpClientProtocol

        Friend Const NS As String = "urn:spendenwebservice:szr"

        Public SecurityValue As Security

        ''' <summary>
        ''' Returns the vbPKs for the requested target areas in FremdBPK. The four switches are
        ''' always False in this program.
        ''' </summary>
        <SoapHeader("SecurityValue"),
         SoapDocumentMethod(NS & "#GetBPK", RequestNamespace:=NS, ResponseNamespace:=NS, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function GetBPK(PersonInfo As PersonInfoType, BereichsKennung As String, VKZ As String,
                               <XmlElement("Target")> Target() As FremdBPKRequestType,
                               Option1 As Boolean, Option2 As Boolean, Option3 As Boolean, Option4 As Boolean,
                               <Out(), XmlElement("FremdBPK")> ByRef FremdBPK() As FremdBPKType,
                               <Out(), XmlElement("PersonInfoResult")> ByRef PersonInfoResult() As PersonInfoType) As String
            Dim results() As Object = Me.Invoke("GetBPK", New Object() {PersonInfo, BereichsKennung, VKZ, Target, Option1, Option2, Option3, Option4})
            FremdBPK = CType(results(1), FremdBPKType())
            PersonInfoResult = CType(results(2), PersonInfoType())
            Return CType(results(0), String)
        End Function
    End Class

    <XmlRoot([Namespace]:=SZRService.NS, IsNullable:=False)>
    Public Class Security
        Inherits SoapHeader
        Public pvpToken As pvpTokenType
    End Class

    Public Class pvpTokenType
        Public authenticate As pvpTokenTypeAuthenticate
        Public authorize As pvpTokenTypeAuthorize
        <XmlAttribute()> Public version As gvVersionType
    End Class

    Public Enum gvVersionType
        <XmlEnum("3.0")> Item30
    End Enum

    Public Class pvpTokenTypeAuthenticate
        Public participantId As String
        <XmlElement("userPrincipal", GetType(pvpTokenTypeAuthenticateUserPrincipal))> Public Item As Object
    End Class

    Public Class pvpTokenTypeAuthenticateUserPrincipal
        Public userId As String
        Public cn As String
        Public gvOuId As String
        Public ou As String
        Public gvGid As String
        Public gvSecClass As Integer
        <XmlIgnore()> Public gvSecClassSpecified As Boolean
    End Class

    Public Class pvpTokenTypeAuthorize
        <XmlElement("role")> Public role() As pvpTokenTypeAuthorizeRole
    End Class

    Public Class pvpTokenTypeAuthorizeRole
        <XmlAttribute()> Public value As String
    End Class

    Public Class PersonInfoType
        Public Person As PhysicalPersonType
        Public RegularDomicile As PostalAddressType
    End Class

    Public Class PhysicalPersonType
        Public Name As PersonNameType
        Public AlternativeName As AlternativeNameType
        Public Sex As String
        Public DateOfBirth As String
        Public PlaceOfBirth As String
        Public CountryOfBirth As String
        Public Nationality As String
    End Class

    Public Class PersonNameType
        Public PrefixedDegree As String
        Public GivenName As String
        Public FamilyName As String
        Public SuffixedDegree As String
    End Class

    Public Class AlternativeNameType
        Public FamilyName As String
    End Class

    Public Class PostalAddressType
        Public PostalCode As String
        Public DeliveryAddress As DeliveryAddressType
    End Class

    Public Class DeliveryAddressType
        Public StreetName As String
        Public BuildingNumber As String
    End Class

    Public Class FremdBPKRequestType
        Public BereichsKennung As String
        Public VKZ As String
    End Class

    Public Class FremdBPKType
        Public BereichsKennung As String
        Public FremdBPK As String
    End Class

End Namespace
