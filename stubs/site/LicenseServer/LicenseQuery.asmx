<%@ WebService Language="C#" Class="LicenseQueryStandIn" %>
// Stand-in for the vendor's licence activation web service: it can issue no key and refuses every request.
using System.Web.Services;

[WebService(Namespace = "http://tempuri.org/")]
public class LicenseQueryStandIn : WebService
{
    [WebMethod]
    public string RequestActivationKeyFromServerKey(string ServerKey, string Developer, string Product)
    {
        return "REFUSED: this licence server issues no activation keys (" + Product + ").";
    }
}
