/*
 * Wraps a SOAP HTTP client that sends one XML node to a remote ProcessRequest web method and
 * returns the node the server replies with. The constructor fixes the endpoint URL, timeout,
 * credentials and a cookie store; ProcessRequest then makes a blocking call through the base
 * class.
 */
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml;
using System.Net;

[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Web.Services.WebServiceBindingAttribute(Name = "SPFWebServiceSoap", Namespace = "http://localhost/RENVATECServer/")]
internal class WebRequests : System.Web.Services.Protocols.SoapHttpClientProtocol
{
    public WebRequests(string pstrURL, int pintTimeout, ICredentials pobjCredentials)
    {
        // The base class timeout is in milliseconds.
        this.Timeout = pintTimeout;
        this.Url = pstrURL;
        // A fresh cookie container per instance keeps cookies the server sets for later calls made
        // through this same client.
        CookieContainer = new System.Net.CookieContainer();
        Credentials = pobjCredentials;
    }

    [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://localhost/SPF40Server/ProcessRequest", RequestNamespace = "http://localhost/SPF40Server/", ResponseNamespace = "http://localhost/SPF40Server/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
    [return: System.Xml.Serialization.XmlAnyElementAttribute()]
    [System.Web.Services.WebMethodAttribute()]
    public System.Xml.XmlNode ProcessRequest([System.Xml.Serialization.XmlAnyElementAttribute()] System.Xml.XmlNode request)
    {
        // Invoke serializes the node as the wrapped request body and blocks until the reply
        // arrives; the first result element holds the returned node.
        object[] results = this.Invoke("ProcessRequest", new object[] {
                    request});
        return ((System.Xml.XmlNode)(results[0]));
    }
}
