Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace depoServiceAPI

    ''' <summary>
    ''' Client proxy of the meeting web service, as its web reference generates it. Its address is
    ''' the setting daldavo_depoServiceAPI_APIServiceDepo.
    ''' </summary>
    <WebServiceBinding(Name:="APIServiceDepoSoap", [Namespace]:="http://tempuri.org/")>
    Partial Public Class APIServiceDepo
        Inherits SoapHttpClientProtocol

        Public Sub New()
            MyBase.New()
            Me.Url = My.Settings.daldavo_depoServiceAPI_APIServiceDepo
        End Sub

        ''' <summary>The meeting and media server that a meeting key belongs to.</summary>
        <SoapDocumentMethod("http://tempuri.org/smgrConnectInfo", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/",
            Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function smgrConnectInfo(ByVal dskey As String) As smConnectInfo
            Dim results() As Object = Me.Invoke("smgrConnectInfo", New Object() {dskey})
            Return CType(results(0), smConnectInfo)
        End Function
    End Class

    <XmlType([Namespace]:="http://tempuri.org/")>
    Partial Public Class smConnectInfo
        Public dsKey As String
        Public Meet_ID As String
        Public Meet_MSDomain As String
        Public Meet_MSApplication As String
        Public Meet_MSDefaultPort As Integer
        Public Meet_MSDefaultProtocol As String
    End Class

End Namespace
