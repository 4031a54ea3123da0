' Calls the server's SOAP operations over HTTP, each exposed as a synchronous method that passes
' its arguments to Invoke and casts the first returned element to an XmlNode. ProcessRequest also
' has Begin/End and event-based asynchronous forms. The event form routes completion through
' OnProcessRequestOperationCompleted, which wraps the results in ProcessRequestCompletedEventArgs.
' Each instance has its own cookie container, so cookies set by one call are sent with later calls
' on the same instance.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Administration
    <System.Web.Services.WebServiceBindingAttribute(Name:="SPFWebServiceSoap", [Namespace]:="http://localhost/SPF40Server/"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class SPFWebService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Private ProcessRequestOperationCompleted As System.Threading.SendOrPostCallback

        Public Sub New(ByVal pstrURL As String, ByVal pintTimeout As Integer, ByVal pobjCredentials As System.Net.ICredentials)
            MyBase.New()
            ' Timeout is in milliseconds, as the base protocol defines it.
            Me.Timeout = pintTimeout
            MyBase.Url = pstrURL
            ' Without a container the protocol keeps no cookies between requests, so session
            ' cookies returned by earlier calls would not reach later ones.
            MyBase.CookieContainer = New System.Net.CookieContainer
            Me.Credentials = pobjCredentials

        End Sub

        ''' <summary>
        ''' Only this operation carries the SPF SOAP extension attribute, so only its request and
        ''' response streams pass through SPFSoapExtension; Authentication, DisableAutoLogin and
        ''' IWAEnabled use the plain pipeline.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://localhost/SPF40Server/ProcessRequest", RequestNamespace:="http://localhost/SPF40Server/", ResponseNamespace:="http://localhost/SPF40Server/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped), SPFSoapExtensionattribute()> _
        Public Function ProcessRequest(ByVal request As System.Xml.XmlNode) As System.Xml.XmlNode
            ' Invoke returns the return value followed by any out values, so element 0 is the
            ' response node.
            Dim results() As Object = Me.Invoke("ProcessRequest", New Object() {request})
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        ''' <summary>
        ''' Starts the same call without blocking; pass the returned IAsyncResult to
        ''' EndProcessRequest, which throws any failure from the call and otherwise returns the
        ''' response node.
        ''' </summary>
        Public Function BeginProcessRequest(ByVal request As System.Xml.XmlNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ProcessRequest", New Object() {request}, callback, asyncState)
        End Function

        Public Function EndProcessRequest(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        Public Event ProcessRequestCompleted As ProcessRequestCompletedEventHandler

        Public Overloads Sub ProcessRequestAsync(ByVal pobjRequest As System.Xml.XmlNode, ByVal pobjUserState As Object)
            ' The callback delegate is created on first use and reused for every later
            ' asynchronous call on this proxy.
            If (Me.ProcessRequestOperationCompleted Is Nothing) Then
                Me.ProcessRequestOperationCompleted = AddressOf Me.OnProcessRequestOperationCompleted
            End If
            ' The user state comes back as UserState in the event arguments, letting a handler
            ' tell concurrent calls apart.
            Me.InvokeAsync("ProcessRequest", New Object() {pobjRequest}, Me.ProcessRequestOperationCompleted, pobjUserState)
        End Sub

        Private Sub OnProcessRequestOperationCompleted(ByVal pobjArg As Object)
            ' With no subscriber the completion is dropped, including any error the call produced.
            If (Not (Me.ProcessRequestCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(pobjArg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ProcessRequestCompleted(Me, New ProcessRequestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://localhost/SPF40Server/Authentication", RequestNamespace:="http://localhost/SPF40Server/", ResponseNamespace:="http://localhost/SPF40Server/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function Authentication() As System.Xml.XmlNode
            ' An empty object array sends the operation with no parameters.
            Dim results() As Object = Me.Invoke("Authentication", New Object(-1) {})
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        Public Function BeginAuthentication(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Authentication", New Object(-1) {}, callback, asyncState)
        End Function

        Public Function EndAuthentication(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://localhost/SPF40Server/DisableAutoLogin", RequestNamespace:="http://localhost/SPF40Server/", ResponseNamespace:="http://localhost/SPF40Server/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function DisableAutoLogin() As System.Xml.XmlNode
            Dim results() As Object = Me.Invoke("DisableAutoLogin", New Object(-1) {})
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://localhost/SPF40Server/IWAEnabled", RequestNamespace:="http://localhost/SPF40Server/", ResponseNamespace:="http://localhost/SPF40Server/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function IWAEnabled() As System.Xml.XmlNode
            Dim results() As Object = Me.Invoke("IWAEnabled", New Object(-1) {})
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        ''' <summary>
        ''' Carries the outcome of ProcessRequestAsync to ProcessRequestCompleted handlers.
        ''' </summary>
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"), _
         System.ComponentModel.DesignerCategoryAttribute("code"), _
         System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Class ProcessRequestCompletedEventArgs
            Inherits System.ComponentModel.AsyncCompletedEventArgs

            Private mobjResults() As Object

            Friend Sub New(ByVal pobjResults() As Object, ByVal pobjException As System.Exception, ByVal pobjCancelled As Boolean, ByVal pobjUserState As Object)
                MyBase.New(pobjException, pobjCancelled, pobjUserState)
                Me.mobjResults = pobjResults
            End Sub

            Public ReadOnly Property Result() As System.Xml.XmlNode
                Get
                    ' Throws instead of returning when the call failed or was cancelled, so
                    ' handlers should check Error or Cancelled before reading Result.
                    Me.RaiseExceptionIfNecessary()
                    Return CType(Me.mobjResults(0), System.Xml.XmlNode)
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Signature of handlers attached to ProcessRequestCompleted.
        ''' </summary>
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")> _
        Public Delegate Sub ProcessRequestCompletedEventHandler(ByVal sender As Object, ByVal e As ProcessRequestCompletedEventArgs)

    End Class
End Namespace
