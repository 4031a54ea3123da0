Imports System
Imports System.Xml.XPath
Imports System.Net
Imports System.Timers
Imports System.ComponentModel
Imports SPF.Diagnostics
Imports SPF.Client.Resources
Imports SPF.Client.Utils.FileUtils
Imports SPF.Client.Forms


Namespace Administration
    'Facilitates the connection to a SPFServer. Contained by SPFServerCollection
    Public Class SPFServer

        'Collection class containing this object
        Private mobjSPFServerCollection As SPFServerCollection = Nothing

        'Name of the server
        Private mstrName As String = ""
        ''' <summary>
        ''' Name of the web server as in HTTP://&lt;WebHost&gt;/...
        ''' </summary>
        Private mstrWebHost As String = ""
        ''' <summary>
        ''' Name of web dir at HTTP://&lt;WebHost&gt;/&lt;WebDirectory&gt;
        ''' </summary>
        Private mstrWebDirectory As String = ""
        ''' <summary>
        ''' Whether this server is 'given' by a prior admin settings or registry settings, as opposed to a user defined server, in which 
        ''' case it can be edited in the Server dialog stored in the registry.
        ''' </summary>
        Private mblnEditable As Boolean = False

        'Whether this server uses https:// or http://
        Private mstrConnectionType As String = ""

        'Whether this server is trusted by default
        Private mblnTrusted As Boolean = True

        ''' <summary>
        ''' Represents whether the server supports auto logon
        ''' </summary>
        Private mblnAutoLogin As Boolean = False

        ''' <summary>
        ''' Represents whether the server is configured as disabled for auto logon
        ''' </summary>
        Private mblnDisableAutoLogin As Boolean = False

        'Number of times a server has 'attempted' to be authenticated.
        'On the construction of a server, this value is set to 1.
        Private mintAuthorisationAttemptCnt As Integer = 1

        'A reference to the base class of this component
        Private mobjSPFWindowsClient As SPFWindowsClient

        'Credentials used in Trusted Connections
        Private mobjCredentials As ICredentials = Nothing

        ''' <summary>
        ''' Set after a successful ping from the server's IWAEnabled reply; stays False when the
        ''' request carried no Authorization header.
        ''' </summary>
        Private mblnIWAEnabled As Boolean = False

        'Constructors
        Public Sub New(ByVal pstrName As String, ByVal pstrWebHost As String, ByVal pstrWebDirectory As String)
            ' Defaults to an editable, plain http, trusted server.
            Me.New(pstrName, pstrWebHost, pstrWebDirectory, True, False, True)
        End Sub

        Public Sub New(ByVal pstrName As String, ByVal pstrWebHost As String, ByVal pstrWebDirectory As String, ByVal pblnEditable As Boolean)

            'The name of the server, friendly name.
            mstrName = pstrName

            'The web host to connect to.
            mstrWebHost = pstrWebHost

            'The 'sub' web directory of the web host.  Either contains the 'default.aspx' page or 'ping.html'. Typically used when 
            'connecting to firewall servers.
            mstrWebDirectory = pstrWebDirectory

            'Whether this server is an 'authorised server' from SPServerAdmin or the registry, or a user defined server
            mblnEditable = pblnEditable

            'May also be set as https.
            mstrConnectionType = "http"

            'Secure connection is trusted by default.
            mblnTrusted = True

        End Sub

        Public Sub New(ByVal pstrName As String, ByVal pstrWebHost As String, ByVal pstrWebDirectory As String, _
                       ByVal pblnEditable As Boolean, ByVal pblnSecureConnection As Boolean, ByVal pblnTrusted As Boolean)

            'The name of the server, friendly name.
            mstrName = pstrName

            'The web host to connect to.
            mstrWebHost = pstrWebHost

            'The 'sub' web directory of the web host.  Either contains the 'default.aspx' page or 'ping.html'. Typically used when 
            'connecting to firewall servers.
            mstrWebDirectory = pstrWebDirectory

            'Whether this server is an 'authorised server' from SPServerAdmin or the registry, or a user defined server
            mblnEditable = pblnEditable

            'May also be set as https.
            If pblnSecureConnection Then

                mstrConnectionType = "https"

            Else 'Traditional UCS connection.

                mstrConnectionType = "http"

            End If


            'Secure connection is trusted by default.
            mblnTrusted = pblnTrusted

        End Sub

        'Public Properties
        Public Property SPFWindowsClient() As SPFWindowsClient
            Set(ByVal Value As SPFWindowsClient)

                mobjSPFWindowsClient = Value

            End Set
            Get
                SPFWindowsClient = mobjSPFWindowsClient
            End Get
        End Property

        <Browsable(False)> _
        Public Property SPFServerCollection() As SPFServerCollection
            Set(ByVal Value As SPFServerCollection)

                mobjSPFServerCollection = Value

            End Set
            Get
                SPFServerCollection = mobjSPFServerCollection
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property Editable() As Boolean
            Get

                Editable = mblnEditable

            End Get
        End Property

        Public ReadOnly Property DisableAutoLogin() As Boolean
            Get
                DisableAutoLogin = mblnDisableAutoLogin
            End Get
        End Property

        Public ReadOnly Property AutoLogin() As Boolean
            Get

                AutoLogin = mblnAutoLogin


            End Get
        End Property

        Public Property IWAEnabled() As Boolean
            Set(ByVal Value As Boolean)
                mblnIWAEnabled = Value
            End Set
            Get
                IWAEnabled = mblnIWAEnabled
            End Get
        End Property

        'Determines whether or not the authorisation in IsAuthenticated will be repeated
        Public Property AuthorisationAttemptCount() As Integer
            Set(ByVal Value As Integer)

                mintAuthorisationAttemptCnt = Value

            End Set
            Get
                AuthorisationAttemptCount = mintAuthorisationAttemptCnt
            End Get
        End Property

        ''' <summary>
        ''' Get the credentials associated with this server (for calls to the server)
        ''' </summary>
        ''' <returns>The credentials iff set previously, else Nothing</returns>
        Public Property Credentials() As ICredentials
            Set(ByVal value As ICredentials)
                mobjCredentials = value
            End Set
            Get
                Credentials = mobjCredentials
            End Get
        End Property

        Public ReadOnly Property StartURL() As String
            Get
                Return Me.ConnectionType & "://" & Me.WebHost & "/" & Me.WebDirectory & "/ping.html"
            End Get
        End Property

        Public Function IsAuthenticated_NotTrusted() As Boolean

            Dim objCredentials As ICredentials

            ' Prompts when nothing is stored, or when the stored credentials have no NTLM entry
            ' for the current StartURL, e.g. after WebHost has changed.
            If Me.Credentials Is Nothing OrElse Me.Credentials.GetCredential(New Uri(Me.StartURL), "NTLM") Is Nothing Then

                'Create a credential dialogue.
                Dim objCredentialsForm As New CredentialsForm(Me)

                ' On Cancel no request is made and nothing is stored. Entered credentials are kept
                ' only once IsAuthenticated succeeds.
                If objCredentialsForm.ShowDialog() = Windows.Forms.DialogResult.OK Then

                    'Set new credentials.
                    Dim objCredentialCache As New CredentialCache
                    objCredentialCache.Add(New Uri(Me.StartURL), "NTLM", objCredentialsForm.NewCredentials)
                    ' Unwraps the single NTLM credential, so Credentials later holds a plain
                    ' credential rather than this cache.
                    objCredentials = objCredentialCache.GetCredential(New Uri(Me.StartURL), "NTLM")

                Else

                    Return False

                End If

            Else

                'Just get the existing Credentials.
                objCredentials = Me.Credentials.GetCredential(New Uri(Me.StartURL), "NTLM")

            End If

            'Try to authenticate using supplied credentials three times, in case of random exceptions caused by overloading or print/fax servers
            'jogging the connection.
            For iCount As Integer = 1 To 3
                ' Each failed try raises AuthorisationAttemptCount by one, so the third failure
                ' from a count of 1 is the one that gets logged.
                Tracing.Info(TracingTypes.ApplicationWarning, Date.Now.ToString & ": ServerClasses.SPFServer.IsAuthenticated_NotTrusted - Attempting to authenticate server " & Me.Name & " using the server domain credentials")

                ' The first success ends the loop, and IsAuthenticated resets the attempt count to
                ' 1.
                If Me.IsAuthenticated(objCredentials) Then Return True

            Next

            Return False

        End Function

        Public Function IsAuthenticated_Trusted() As Boolean

            Tracing.Info(TracingTypes.ApplicationWarning, Date.Now.ToString & ": ServerClasses.SPFServer.IsAuthenticated_Trusted - Attempting to authenticate server " & Me.Name & " using the default credentials")
            ' Uses the process identity's Windows credentials, with a single attempt and no
            ' prompt.
            Return Me.IsAuthenticated(CredentialCache.DefaultCredentials)

        End Function

        ''' <summary>
        ''' Never throws to the caller. Any failure, including the SPFException raised inside, lands
        ''' in the outer Catch and returns False.
        ''' </summary>
        Private Function IsAuthenticated(ByVal pobjCredentials As ICredentials) As Boolean

            'Adding performance
            Dim objStopWatch As New System.Timers.StopWatch

            Try

                'Tracing
                Tracing.Info(TracingTypes.ApplicationWarning, Date.Now.ToString & ": ServerClasses.SPFServer.IsAuthenticated.1 - Attempting to authenticate the server " & Me.Name & " by calling the ping.html page. URL identifying server and ping.html page is " & StartURL)

                'Set timeout
                Dim appReader As New System.Configuration.AppSettingsReader
                ' The config value is in seconds and HttpWebRequest.Timeout takes milliseconds.
                Dim iTimeout As Integer
                ' A missing key or a non-integer value falls back to 2000 ms.
                Try
                    'check if timeout is overridden!
                    iTimeout = appReader.GetValue("IsResponding.Timeout", GetType(Integer))

                    'cap timeout to less than max value
                    If iTimeout > Integer.MaxValue \ 1000 Then iTimeout = Integer.MaxValue \ 1000

                    ' Change to milliseconds for internal use
                    iTimeout = iTimeout * 1000
                Catch ex As Exception
                    'use default if there is an error
                    '   in this step, which is the first (primary) authentication step, default to 2 seconds
                    iTimeout = 2000
                End Try

                'Tracing
                Tracing.Info(TracingTypes.ApplicationWarning, Date.Now.ToString & ": ServerClasses.SPFServer.IsAuthenticated.2 - Timeout (in seconds): " & iTimeout.ToString)

                'Disable proxy list for local addresses - the effectively disables Client Proxy Settings for local addresses, but will 
                ' still apply to and log external proxy access if in a domain.
                Dim objWebProxy As New WebProxy
                ' Skips the proxy for local addresses and authenticates to it as the current
                ' Windows user.
                objWebProxy.BypassProxyOnLocal = True
                objWebProxy.UseDefaultCredentials = True
                ' Applied to this request only, so the process-wide DefaultWebProxy is left as is.

                'Create a web request to the AuthorisationServer on the relevant Server ...
                Dim objHttpWebRequest As HttpWebRequest = CType(WebRequest.Create(Me.StartURL), HttpWebRequest)

                'Set proxy
                objHttpWebRequest.Proxy = objWebProxy

                'Set credentials
                objHttpWebRequest.Credentials = pobjCredentials

                'Set timeout
                objHttpWebRequest.Timeout = iTimeout 'Number of milliseconds before abandoning an attempt to connect

                'Log timeout
                Tracing.Info(TracingTypes.ApplicationWarning, Date.Now.ToString & ": ServerClasses.SPFServer.IsAuthenticated.3 - WebRequest timeout (in seconds): " & objHttpWebRequest.Timeout.ToString)

                'We need to get the FinalResponseURI and the result of the GetResponse stuff otherwise we end up with loads of valid session 
                'error messages all over the place ... However,  just by getting the result and displaying it is an authentication success.
                'If credentials supplied are server domain credentials, then 401 error (user is not authorised) can be resolved.
                Dim objHttpWebResponse As HttpWebResponse = Nothing
                ' Starting the stopwatch here keeps setup out of the measured time, which covers
                ' only GetResponse.
                Try

                    'Start performance monitor.
                    objStopWatch.Start()

                    ' Throws WebException on a timeout, on a name or connection failure, and on a
                    ' non-success status such as 401.
                    objHttpWebResponse = CType(objHttpWebRequest.GetResponse, HttpWebResponse)

                    'End performance notice and log results
                    objStopWatch.Stop()
                    Tracing.Info(TracingTypes.ApplicationWarning, Date.Now.ToString & ": ServerClasses.SPFServer.IsAuthenticated.4 - Time taken to get response (milliseconds): " & objStopWatch.ToString)

                    ' Must come before SetAutoLogin and SetIWAEnabled, because their web service
                    ' calls use Me.Credentials.
                    Me.Credentials = pobjCredentials

                    'Check whether or not server supports auto logon
                    SetAutoLogin(objHttpWebRequest, objHttpWebResponse)

                    'Check whether or not server supports IWA
                    SetIWAEnabled(objHttpWebRequest, objHttpWebResponse)

                    'Indicate that the server has been authenticated.
                    mintAuthorisationAttemptCnt = 1
                    Tracing.Info(TracingTypes.ApplicationWarning, Date.Now.ToString & ": ServerClasses.SPFServer.IsAuthenticated.5 -  Successfully authenticated server " & Me.Name & ". URL identifying server and ping.html page is " & StartURL)

                    ' True here, since GetResponse returned. The response is closed in Finally.
                    Return objHttpWebRequest.HaveResponse

                    'If it is a WebException - derive the message and throw a custom SPFException ....
                Catch objException As Exception

                    'End performance notice and log results
                    objStopWatch.Stop()
                    Tracing.Info(TracingTypes.ApplicationWarning, Date.Now.ToString & ": ServerClasses.SPFServer.IsAuthenticated.4 - Time taken to get response (milliseconds): " & objStopWatch.ToString)

                    ' Matches the exact type only. Exceptions of other types return False without
                    ' being rethrown.
                    If objException.GetType Is GetType(WebException) Then


                        Dim objWebException As WebException
                        objWebException = CType(objException, WebException)
                        Tracing.Info(TracingTypes.ApplicationWarning, Date.Now.ToString & ": ServerClasses.SPFServer.IsAuthenticated.5 -  Failed to authenticate server " & Me.Name & ". Web Exception Status: " & objWebException.Status.ToString)
                        Tracing.Info(TracingTypes.ApplicationWarning, Date.Now.ToString & ": ServerClasses.SPFServer.IsAuthenticated.6 -  Web Exception: " & objException.Message)
                        Select Case objWebException.Status
                            Case WebExceptionStatus.Timeout
                                ' 6207 marks a timeout. Every other WebException status maps to
                                ' 6704, and the outer Catch tells them apart by these numbers.
                                Throw New SPFException(6207, New String() {Me.Name}, objException)
                            Case Else
                                Throw New SPFException(6704, New String() {Me.Name}, objException)
                        End Select

                    Else

                        Return False

                    End If

                Finally

                    ' The response is closed so that its connection goes back to the pool; open ones
                    ' block later requests.
                    If objHttpWebResponse IsNot Nothing Then objHttpWebResponse.Close()

                End Try

            Catch ex As Exception

                'Detect differences based on whether the server is 'trusted' or not ...    
                If (Me.Trusted And Me.mintAuthorisationAttemptCnt = 1) Or (Not Me.Trusted And Me.mintAuthorisationAttemptCnt = 3) Then

                    'Log exceptions if thrown, probably due to access denied.
                    If TypeOf ex Is SPFException AndAlso CType(ex, SPFException).Number = 6207 Then
                        Tracing.Info(TracingTypes.ApplicationWarning, Date.Now.ToString & ": ServerClasses.SPFServer.IsAuthenticated.6 Exception - " & SPFResources.GetStringWithParameters(6207, New String() {Me.Name}) & ":- " & ex.Message)
                    ElseIf TypeOf ex Is SPFException AndAlso CType(ex, SPFException).Number = 6704 Then
                        Tracing.Info(TracingTypes.ApplicationWarning, Date.Now.ToString & ": ServerClasses.SPFServer.IsAuthenticated.6 Exception - " & SPFResources.GetStringWithParameters(6704, New String() {Me.Name}) & ":- " & ex.Message)
                    Else
                        Tracing.Info(TracingTypes.ApplicationWarning, Date.Now.ToString & ": ServerClasses.SPFServer.IsAuthenticated.6 Exception - Unable to authenticate server:- " & ex.Message)
                    End If

                End If
                ' Counted on every failure, logged or not. Only a successful response resets it to
                ' 1.
                mintAuthorisationAttemptCnt = mintAuthorisationAttemptCnt + 1
                Return False

            End Try

        End Function

        Private Sub SetAutoLogin(ByVal pobjHttpWebRequest As System.Net.HttpWebRequest, ByVal pobjHttpWebResponse As System.Net.HttpWebResponse)

            ' Only a 200 response changes the flag. Any other status leaves the previous value.
            Select Case pobjHttpWebResponse.StatusCode
                Case Net.HttpStatusCode.OK

                    ' An Authorization header on the request means credentials were negotiated
                    ' with the server. Without one, the server let the request through
                    ' anonymously.
                    If pobjHttpWebRequest.Headers(System.Net.HttpRequestHeader.Authorization) Is Nothing Then
                        mblnAutoLogin = False
                    Else
                        If IsAutoLoginDisabled() = True Then
                            mblnAutoLogin = False
                        Else
                            mblnAutoLogin = True
                        End If
                    End If

            End Select

        End Sub

        Private Function IsAutoLoginDisabled() As Boolean
            ' Errors are swallowed, including a missing SPFServerCollection or SPFConnection, a
            ' missing node, or text that CBool cannot parse. mblnDisableAutoLogin then keeps its
            ' previous value and is returned.
            Try

                Dim pobjXmlNode As Xml.XmlNode
                Dim objSPOWebService As SPFWebService = New SPFWebService(Me.SPFServerCollection.SPFConnection.ServerVirDir & "ServerRequest.asmx", 8000, Me.Credentials)
                pobjXmlNode = objSPOWebService.DisableAutoLogin
                ' SelectSingleNode with "//" finds the first DisableAutoLogin element anywhere
                ' under the returned node.
                mblnDisableAutoLogin = CBool(pobjXmlNode.SelectSingleNode("//DisableAutoLogin").InnerText)

                'Force garbage collection on web calls here.
                pobjXmlNode = Nothing
                objSPOWebService = Nothing

            Catch ex As Exception
            Finally

                IsAutoLoginDisabled = mblnDisableAutoLogin

            End Try
        End Function

        Private Sub SetIWAEnabled(ByVal pobjHttpWebRequest As System.Net.HttpWebRequest, ByVal pobjHttpWebResponse As System.Net.HttpWebResponse)

            Select Case pobjHttpWebResponse.StatusCode
                Case Net.HttpStatusCode.OK

                    If pobjHttpWebRequest.Headers(System.Net.HttpRequestHeader.Authorization) Is Nothing Then
                        mblnIWAEnabled = False
                    Else
                        ' The return value is not needed, because IsIWAEnabled sets mblnIWAEnabled
                        ' itself.
                        IsIWAEnabled()

                    End If

            End Select

        End Sub

        Private Function IsIWAEnabled() As Boolean
            ' Failures are swallowed and the previous mblnIWAEnabled is returned unchanged.
            Try

                Dim pobjXmlNode As Xml.XmlNode
                Dim objSPOWebService As SPFWebService = New SPFWebService(Me.SPFServerCollection.SPFConnection.ServerVirDir & "ServerRequest.asmx", 8000, Me.Credentials)
                pobjXmlNode = objSPOWebService.IWAEnabled
                mblnIWAEnabled = CBool(pobjXmlNode.SelectSingleNode("//IWAEnabled").InnerText)

                'Force garbage collection on web calls here.
                pobjXmlNode = Nothing
                objSPOWebService = Nothing

            Catch ex As Exception
            Finally

                IsIWAEnabled = mblnIWAEnabled

            End Try
        End Function

        'Accepts only certificates without validation problems.
        Private Class AcceptAllCertificatePolicy
            Implements ICertificatePolicy
            Public Function CheckValidationResult(ByVal srvPoint As ServicePoint, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal request As WebRequest, ByVal problem As Integer) As Boolean Implements ICertificatePolicy.CheckValidationResult
                ' A non-zero problem code means a validation error, so that certificate is
                ' refused.
                Return problem = 0
            End Function
        End Class

        <System.ComponentModel.Category("SmartPlant Foundation")> _
        Public Property Name() As String
            Set(ByVal Value As String)
                mstrName = Value
                ' Each change to a connection setting tells the owning collection, if there is
                ' one.
                If mobjSPFServerCollection IsNot Nothing Then mobjSPFServerCollection.OnChange()

            End Set
            Get
                Name = mstrName
            End Get
        End Property

        <System.ComponentModel.Category("SmartPlant Foundation")> _
        Public Property WebHost() As String
            Set(ByVal Value As String)
                mstrWebHost = Value
                If mobjSPFServerCollection IsNot Nothing Then mobjSPFServerCollection.OnChange()

            End Set
            Get
                WebHost = mstrWebHost
            End Get
        End Property

        <System.ComponentModel.Category("SmartPlant Foundation")> _
        Public Property WebDirectory() As String
            Set(ByVal Value As String)
                mstrWebDirectory = Value
                If mobjSPFServerCollection IsNot Nothing Then mobjSPFServerCollection.OnChange()

            End Set
            Get
                WebDirectory = mstrWebDirectory
            End Get
        End Property

        <System.ComponentModel.Category("SmartPlant Foundation")> _
        Public Property ConnectionType() As String
            Set(ByVal Value As String)
                mstrConnectionType = Value
                If mobjSPFServerCollection IsNot Nothing Then mobjSPFServerCollection.OnChange()

            End Set
            Get
                ConnectionType = mstrConnectionType
            End Get
        End Property

        <System.ComponentModel.Category("SmartPlant Foundation")> _
        Public Property Trusted() As Boolean
            Set(ByVal Value As Boolean)
                mblnTrusted = Value
                If mobjSPFServerCollection IsNot Nothing Then mobjSPFServerCollection.OnChange()

            End Set
            Get
                Trusted = mblnTrusted
            End Get
        End Property

        Public Overrides Function ToString() As String
            ToString = Me.Name
        End Function

    End Class

End Namespace
