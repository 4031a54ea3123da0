/*
 * Asks a remote server to sign off one workflow step for an existing session. The constructor
 * builds the endpoint URL and a client with a five-minute timeout; SignOff wraps the session and
 * step identifiers in a Query document and posts its root element.
 */
using System.Security;
using System.Xml;

public class WebSignOff
{
    private WebRequests _webRequests;
    private string _sessionId = string.Empty;
    private string _workflowStepId = string.Empty;
    private string _serviceMethod = "SignOffStep";

    public WebSignOff(string i_serviceHost, string i_SessionId, string i_WorkflowStepId, string i_SiteName = "RENVATECServer")
    {
        string urlItem = string.Format("http://{0}/{1}/ServerRequest.asmx", i_serviceHost, i_SiteName);
        _webRequests = new WebRequests(urlItem, 300000, null);
        _sessionId = i_SessionId;
        _workflowStepId = i_WorkflowStepId;
    }

    public void SignOff()
    {
        XmlDocument oXML = new XmlDocument();
        // SecurityElement.Escape turns characters such as <, & and quotes into entities, so an
        // identifier cannot break the XML.
        string strXML = "<Query><Method>RENVATECWorkflowAPI</Method><SessionInfo><SessionID>" + SecurityElement.Escape(_sessionId) + "</SessionID><CalledFrom>WebAPI</CalledFrom></SessionInfo><WorkflowAPI>" + SecurityElement.Escape(_serviceMethod) + "</WorkflowAPI><StepUID>" + SecurityElement.Escape(_workflowStepId) + "</StepUID></Query>";
        oXML.LoadXml(strXML);
        // The string has no XML declaration, so FirstChild is the Query root.
        XmlElement resultRequest = (XmlElement)oXML.FirstChild;
        XmlElement resultData = (XmlElement)_webRequests.ProcessRequest(resultRequest);
    }
}
