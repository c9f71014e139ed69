Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace LicenseQuery
    ''' <summary>
    ''' Client of the licence activation web service. Its URL is the appSetting
    ''' "LicenseQuery.LicenseQuery".
    ''' </summary>
    <WebServiceBinding(Name:="LicenseQuerySoap", [Namespace]:="http://tempuri.org/")>
    Public Class LicenseQuery
        Inherits SoapHttpClientProtocol

        Public Sub New()
            ' The URL is read from configuration each time a client is constructed, so a change to
            ' the appSetting applies to the next instance.
            Url = System.Configuration.ConfigurationManager.AppSettings("LicenseQuery.LicenseQuery")
        End Sub

        ''' <summary>
        ''' Literal, wrapped style sends the three arguments as child elements of one
        ''' RequestActivationKeyFromServerKey element in the tempuri namespace.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/RequestActivationKeyFromServerKey", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function RequestActivationKeyFromServerKey(ByVal ServerKey As String, ByVal Developer As String, ByVal Product As String) As String
            ' Invoke returns the response parts as an object array, and element 0 is the service's
            ' string result.
            Return CStr(Invoke("RequestActivationKeyFromServerKey", New Object() {ServerKey, Developer, Product})(0))
        End Function
    End Class
End Namespace
