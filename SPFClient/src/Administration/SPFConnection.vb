Imports System.ComponentModel
Imports System.Xml

Namespace Administration
    ''' <summary>
    ''' The client's link to a server: the server list with its selection, the open sessions and
    ''' the settings every request uses. Login opens a session on the selected server.
    ''' </summary>
    Public Class SPFConnection
        Inherits Component
        Implements ISupportInitialize

        ''' <summary>
        ''' Created on first read of Servers, so code inside this class should go through that
        ''' property rather than this field.
        ''' </summary>
        Private mobjServers As SPFServerCollection
        Private mobjSessions As SPFSessionCollection
        ''' <summary>
        ''' Login builds its request in its own XmlDocument, so this shared document is not used by
        ''' that request.
        ''' </summary>
        Private mobjGeneralXMLDocument As New XmlDocument
        ''' <summary>
        ''' Sent as CalledFrom in the SessionInfo block of the login request.
        ''' </summary>
        Private mstrCalledFrom As String = "VBCLIENT"
        Private mintDebugLevel As Integer = 0
        Private mstrDebugLogDirectory As String = IO.Path.GetTempPath
        ''' <summary>
        ''' 600000 ms is ten minutes. Login passes this value to the web service as its timeout.
        ''' </summary>
        Private mintHttpSubmitTimeout As Integer = 600000
        ''' <summary>
        ''' Defaults to this machine's name. A non-empty host name given to Login replaces it for
        ''' the rest of the connection's life.
        ''' </summary>
        Private mstrHostName As String = Environment.MachineName

        ''' <summary>
        ''' Raised when another session of this connection becomes the selected one.
        ''' </summary>
        Public Event SessionChanged(ByVal sender As Object, ByVal e As EventArgs)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal pobjContainer As IContainer)
            ' MyClass.New runs this class's parameterless constructor even if a subclass overrides
            ' members, then the component joins the container, which disposes it along with its
            ' other components.
            MyClass.New()
            If pobjContainer IsNot Nothing Then pobjContainer.Add(Me)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

#Region "Properties"

        <Browsable(False)>
        Public ReadOnly Property Servers() As SPFServerCollection
            Get
                ' Passes Me so the collection is bound to this connection. Later reads return the
                ' same instance.
                If mobjServers Is Nothing Then mobjServers = New SPFServerCollection(Me)
                Return mobjServers
            End Get
        End Property

        ''' <summary>
        ''' The sessions opened through this connection; created on first read.
        ''' </summary>
        <Browsable(False)>
        Public Property Sessions() As SPFSessionCollection
            Get
                ' A setter call with Nothing leaves the field empty, and the next read then
                ' creates a fresh, empty collection.
                If mobjSessions Is Nothing Then mobjSessions = New SPFSessionCollection(Me)
                Return mobjSessions
            End Get
            Set(ByVal value As SPFSessionCollection)
                mobjSessions = value
            End Set
        End Property

        ''' <summary>
        ''' The document in which request and object nodes are built.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property GeneralXMLDocument() As XmlDocument
            Get
                Return mobjGeneralXMLDocument
            End Get
        End Property

        ''' <summary>
        ''' The selected server's web directory, "{http|https}://{WebHost}/{WebDirectory}/".
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property ServerVirDir() As String
            Get
                Dim objServer As SPFServer = Servers.SelectedServer
                ' Fails before any URL is built, so ServerURI and ServerURL throw the same
                ' exception when nothing is selected.
                If objServer Is Nothing Then Throw New InvalidOperationException("No server is selected.")
                Dim strVirDir As String = objServer.ConnectionType & "://" & objServer.WebHost.Trim("/"c) & "/"
                ' The null check keeps Trim from running on Nothing. A directory made only of
                ' slashes is skipped, so "/" adds nothing and no "//" appears.
                If Not String.IsNullOrEmpty(objServer.WebDirectory) AndAlso objServer.WebDirectory.Trim("/"c) <> "" Then
                    strVirDir &= objServer.WebDirectory.Trim("/"c) & "/"
                End If
                Return strVirDir
            End Get
        End Property

        ''' <summary>
        ''' The selected server's web directory as a URI without the closing slash.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property ServerURI() As Uri
            Get
                Return New Uri(ServerVirDir.TrimEnd("/"c))
            End Get
        End Property

        ''' <summary>
        ''' The address of the selected server's request service.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property ServerURL() As String
            Get
                Return ServerVirDir & "ServerRequest.asmx"
            End Get
        End Property

        ''' <summary>
        ''' The client machine name sent with each request.
        ''' </summary>
        Public Property HostName() As String
            Get
                Return mstrHostName
            End Get
            Set(ByVal value As String)
                mstrHostName = value
            End Set
        End Property

        Public Property CalledFrom() As String
            Get
                Return mstrCalledFrom
            End Get
            Set(ByVal value As String)
                mstrCalledFrom = value
            End Set
        End Property

        ''' <summary>
        ''' Above 0, each request and reply is saved in DebugLogDirectory.
        ''' </summary>
        <Category("Debugging"), DefaultValue(0)>
        Public Property DebugLevel() As Integer
            Get
                Return mintDebugLevel
            End Get
            Set(ByVal value As Integer)
                mintDebugLevel = value
            End Set
        End Property

        <Category("Debugging")>
        Public Property DebugLogDirectory() As String
            Get
                Return mstrDebugLogDirectory
            End Get
            Set(ByVal value As String)
                mstrDebugLogDirectory = value
            End Set
        End Property

        ''' <summary>
        ''' Milliseconds a request may take.
        ''' </summary>
        <Category("Debugging"), DefaultValue(600000)>
        Public Property HttpSubmitTimeout() As Integer
            Get
                Return mintHttpSubmitTimeout
            End Get
            Set(ByVal value As Integer)
                mintHttpSubmitTimeout = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Can be reached from within this assembly and from subclasses. Overriding it without
        ''' calling the base method stops SessionChanged from being raised.
        ''' </summary>
        Protected Friend Overridable Sub OnSessionChange(ByVal e As EventArgs)
            RaiseEvent SessionChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Logs the user in on the selected server and returns the new session, which becomes the
        ''' selected one. The password is sent as its hash. Empty optional values are not sent.
        ''' A refused login (a fault, or a Reply/Exception) is thrown as the server's exception.
        ''' </summary>
        Public Function Login(ByVal pstrUserName As String, ByVal pstrPassword As String, ByVal pstrNewPassword As String,
                              ByVal pstrDomain As String, ByVal pstrRole As String, ByVal pstrConfiguration As String,
                              ByVal pblnForceLogin As Boolean, ByVal pstrHostName As String, ByVal pstrAutoLogin As String) As SPFSession
            ' Set before the request is built, so both ClientMachineName and HostName in the
            ' request carry the new value.
            If Not String.IsNullOrEmpty(pstrHostName) Then HostName = pstrHostName

            Dim objRequest As New XmlDocument
            Dim nodQuery As XmlElement = CType(objRequest.AppendChild(objRequest.CreateElement("Query")), XmlElement)
            nodQuery.AppendChild(objRequest.CreateElement("Method")).InnerText = "Login"
            Dim nodSessionInfo As XmlNode = nodQuery.AppendChild(objRequest.CreateElement("SessionInfo"))
            nodSessionInfo.AppendChild(objRequest.CreateElement("OrigMethodName")).InnerText = "Login"
            nodSessionInfo.AppendChild(objRequest.CreateElement("CalledFrom")).InnerText = CalledFrom
            nodSessionInfo.AppendChild(objRequest.CreateElement("ClientLocale")).InnerText = Globalization.CultureInfo.CurrentCulture.Name
            nodSessionInfo.AppendChild(objRequest.CreateElement("ClientMachineName")).InnerText = HostName
            nodQuery.AppendChild(objRequest.CreateElement("UserName")).InnerText = pstrUserName
            ' Only the hash of the password goes into the request, never the plain text.
            nodQuery.AppendChild(objRequest.CreateElement("Password")).InnerText = SPF.Utilities.SecurityUtilities.CreateHashFromPassword(pstrPassword)
            If Not String.IsNullOrEmpty(pstrNewPassword) Then
                nodQuery.AppendChild(objRequest.CreateElement("NewPassword")).InnerText = SPF.Utilities.SecurityUtilities.CreateHashFromPassword(pstrNewPassword)
            End If
            If Not String.IsNullOrEmpty(pstrDomain) Then nodQuery.AppendChild(objRequest.CreateElement("Domain")).InnerText = pstrDomain
            If Not String.IsNullOrEmpty(pstrRole) Then nodQuery.AppendChild(objRequest.CreateElement("Role")).InnerText = pstrRole
            If Not String.IsNullOrEmpty(pstrConfiguration) Then nodQuery.AppendChild(objRequest.CreateElement("Configuration")).InnerText = pstrConfiguration
            ' ForceLogin is always sent, as Boolean.ToString gives it: "True" or "False".
            nodQuery.AppendChild(objRequest.CreateElement("ForceLogin")).InnerText = pblnForceLogin.ToString
            nodQuery.AppendChild(objRequest.CreateElement("HostName")).InnerText = HostName
            ' The parsed flag is sent to the server here and stored on the new session at the end
            ' of the method.
            Dim blnAutoLogin As Boolean = SPF.Utilities.BooleanUtilities.ConvertToBoolean(pstrAutoLogin)
            nodQuery.AppendChild(objRequest.CreateElement("AutoLogin")).InnerText = blnAutoLogin.ToString

            Dim nodReply As XmlNode
            Try
                ' Arguments are evaluated left to right, so ServerURL throws
                ' InvalidOperationException before SelectedServer.Credentials is read when no
                ' server is selected.
                Dim objService As New SPFWebService(ServerURL, HttpSubmitTimeout, Servers.SelectedServer.Credentials)
                nodReply = objService.ProcessRequest(nodQuery)
            Catch ex As System.Web.Services.Protocols.SoapException
                ' Only SOAP faults are converted to a server exception. Other failures, such as a
                ' timeout, propagate unchanged.
                Throw SPFServerException.Create(New SoapExceptionHelper(ex))
            End Try

            Dim objReply As New XmlDocument
            ' The reply node belongs to another document. Importing it as the root lets the
            ' absolute path "/Reply/Exception" match.
            objReply.AppendChild(objReply.ImportNode(nodReply, True))
            If objReply.SelectSingleNode("/Reply/Exception") IsNot Nothing Then
                Throw LoadException.CreateException(objReply.SelectSingleNode("/Reply/Exception"))
            End If

            ' The reading of Sessions here also creates the collection if it does not exist yet.
            Dim objSession As New SPFSession(Sessions, objReply, Me)
            objSession.mblnAutoLogin = blnAutoLogin
            ' This runs only after both failure checks pass, so a refused login leaves Sessions
            ' unchanged.
            Sessions.Add(objSession)
            Return objSession
        End Function

    End Class
End Namespace
