' Sends XML requests to a remote SOAP web service over HTTP and returns its XML replies. The
' constructor fixes the endpoint, timeout, credentials and a cookie store for each instance. Each
' of the three operations passes its single XmlNode argument to the inherited Invoke by operation
' name, then casts the first returned value back to XmlNode. The cookie container is created per
' instance, so cookies set by one call are sent on later calls only through the same object.
Imports SPF.Client
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml

Namespace Global.BELVATEC.Client.Administration

    <System.Web.Services.WebServiceBindingAttribute(Name:="BELVATECWebServiceSoap", [Namespace]:="http://localhost/RENVATECService/"), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Diagnostics.DebuggerStepThroughAttribute()> _
    Public Class RENVATECWebService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New(ByVal pstrURL As String, ByVal pintTimeout As Integer, ByVal pobjCredentials As System.Net.ICredentials)
            MyBase.New()
            ' Timeout is in milliseconds, as SoapHttpClientProtocol defines it.
            Me.Timeout = pintTimeout
            Me.Url = pstrURL
            ' Without a container, cookies the server sets would not be kept between calls.
            Me.CookieContainer = New System.Net.CookieContainer
            Me.Credentials = pobjCredentials
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://localhost/RENVATECService/MachinePulse", RequestNamespace:="http://localhost/RENVATECService/", ResponseNamespace:="http://localhost/RENVATECService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function MachinePulse(ByVal request As System.Xml.XmlNode) As System.Xml.XmlNode
            ' The name passed to Invoke must match this method's own name, since Invoke finds the
            ' method's SOAP attribute by that name.
            Dim results() As Object = Me.Invoke("MachinePulse", New Object() {request})
            ' With the wrapped parameter style there is one return value, so element zero is the
            ' whole response node.
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://localhost/RENVATECService/MachinesStatus", RequestNamespace:="http://localhost/RENVATECService/", ResponseNamespace:="http://localhost/RENVATECService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function MachinesStatus(ByVal request As System.Xml.XmlNode) As System.Xml.XmlNode
            Dim results() As Object = Me.Invoke("MachinesStatus", New Object() {request})
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://localhost/RENVATECService/ProcessRequest", RequestNamespace:="http://localhost/RENVATECService/", ResponseNamespace:="http://localhost/RENVATECService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ProcessRequest(ByVal request As System.Xml.XmlNode) As System.Xml.XmlNode
            Dim results() As Object = Me.Invoke("ProcessRequest", New Object() {request})
            Return CType(results(0), System.Xml.XmlNode)
        End Function
    End Class

End Namespace
