' Wraps a SOAP HTTP client for a service exposing ProcessRequest and ProcessRequestOneWay, which
' exchange raw XML nodes. Each instance gets a timeout, its own cookie container and the process's
' default credentials at construction. DoExecuteAsyncDelegateWithPayload is the async state that
' SimpleRequest passes through BeginInvoke, so its completion callback can reach the delegate.
' SOAP faults from ProcessRequest are converted into SPFServerException.
Imports SPF.Client
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Services.Description
Imports System.Xml

Namespace SPF

    Public Class DoExecuteAsyncDelegateWithPayload
        Public Property DoExecuteAsyncDelegate As SimpleRequest.DoExecuteAsyncDelegate
        Public Property PayloadOBID As String
        Public Property DomainUID As String
        Public Property SessionInfo As XmlNode
    End Class

    <System.Diagnostics.DebuggerStepThrough(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Web.Services.WebServiceBindingAttribute(Name:="SPFWebServiceSoap", [Namespace]:="http://localhost/SPF40Server/")> _
    Public Class SimpleRequestProtocol
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New(ByVal pstrURL As String)
            MyBase.New()
            ' The default is 600000 milliseconds, which is ten minutes. An InternalRequestTimeout
            ' app setting overrides it, and CInt throws if that setting is not numeric.
            Dim lintTimeout As Integer = 600000
            If System.Configuration.ConfigurationManager.AppSettings("InternalRequestTimeout") IsNot Nothing Then lintTimeout = CInt(System.Configuration.ConfigurationManager.AppSettings("InternalRequestTimeout"))
            InitialiseSimpleRequest(pstrURL, lintTimeout)
        End Sub

        Public Sub New(ByVal pstrURL As String, ByVal pintTimeout As Integer)
            MyBase.New()
            InitialiseSimpleRequest(pstrURL, pintTimeout)
        End Sub

        Private Sub InitialiseSimpleRequest(ByVal pstrURL As String, ByVal pintTimeout As Integer)
            Me.Timeout = pintTimeout
            MyBase.Url = pstrURL
            ' Lets cookies set by the server be sent back on later calls made through this same
            ' instance.
            Me.CookieContainer = New System.Net.CookieContainer
            Me.Credentials = System.Net.CredentialCache.DefaultCredentials
        End Sub

        ''' <summary>
        ''' Shadows the base property only to forward to it; the value is in milliseconds.
        ''' </summary>
        Public Shadows Property Timeout As Integer
            Get
                Return MyBase.Timeout
            End Get
            Set(ByVal value As Integer)
                MyBase.Timeout = value
            End Set
        End Property

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://localhost/SPF40Server/ProcessRequest", RequestNamespace:="http://localhost/SPF40Server/", ResponseNamespace:="http://localhost/SPF40Server/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ProcessRequest(ByVal request As XmlNode) As XmlNode
            Dim results() As Object
            Try
                ' Invoke serialises request as the single argument and returns the output values,
                ' where element 0 is the returned XmlNode.
                results = Me.Invoke("ProcessRequest", New Object() {request})
                Return CType(results(0), XmlNode)
            Catch ex As System.Web.Services.Protocols.SoapException
                ' SoapExceptionHelper unpacks the fault and SPFServerException.Create builds the
                ' exception thrown instead; other exception types propagate unchanged.
                Dim exh As SPF.Client.SoapExceptionHelper = New SPF.Client.SoapExceptionHelper(ex)
                Throw SPFServerException.Create(exh)
            End Try
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://localhost/SPF40Server/ProcessRequestOneWay", RequestNamespace:="http://localhost/SPF40Server/", OneWay:=True, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Sub ProcessRequestOneWay(ByVal request As XmlNode)
            Me.Invoke("ProcessRequestOneWay", New Object() {request})
        End Sub

    End Class

End Namespace
