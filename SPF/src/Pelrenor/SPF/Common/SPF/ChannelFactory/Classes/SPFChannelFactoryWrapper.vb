Imports System
Imports System.ServiceModel.Channels
Imports Pelrenor.SPF.Common.SPF.ChannelFactory.Interfaces

Namespace Pelrenor.SPF.Common.SPF.ChannelFactory.Classes
    ''' <summary>
    ''' The primary consumable class within the SPFChannelFactory library. This class exposes methods that can be called by a 
    ''' web app client, diagnostics tool, or even automated scripting tests to generate a wcf channel client.
    ''' </summary>    
    ''' <remarks>
    ''' Example:
    ''' A web app client calls CreateChannel(http://localhost/spfweb, "ProjectService") on this object to retrieve an IProjectService client instance.
    ''' This object does a little pre-processing on the parameters and then passes them to an SPFChannelFactoryManager that manages a collection
    ''' of factory object connection that can be reused without any further processing. This level of abstraction between the factory manager is
    ''' to allow for distributed caching to be implemented in subsequent releases.
    ''' </remarks>
    ''' <example>
    ''' 'create a channel instance
    ''' Dim objChannel as ISPFChannelFactoryWrapper = New SPFChannelFactoryWrapper
    ''' Using client = objChannel.CreateChannel(of IProjectService)("http://localhost/spfweb", "ProjectService")
    ''' Dim objProject as datacontract = client.Channel.GetProject("ID")
    ''' End Using
    ''' </example>
    Public MustInherit Class SPFChannelFactoryWrapper
        Implements ISPFChannelFactoryWrapper

#Region "Class level Fields"
        ''' <summary>
        ''' This field is created on first use and kept for the life of this object, so every
        ''' channel made through this wrapper shares one factory cache.
        ''' </summary>
        Private mobjSPFChannelFactoryManager As ISPFChannelFactoryManager
#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Returns the ChannelFactory object for a given service contract ChannelType.
        ''' </summary>
        Private ReadOnly Property ChannelFactoryManager As ISPFChannelFactoryManager
            Get
                If mobjSPFChannelFactoryManager Is Nothing Then
                    mobjSPFChannelFactoryManager = New SPFChannelFactoryManager
                End If

                Return mobjSPFChannelFactoryManager
            End Get
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' The primary method consumable by a client to retrieve an ISPFChannelWrapper
        ''' </summary>
        ''' <typeparam name="T">
        ''' The specific service contract "channel type" to be returned
        ''' </typeparam>
        ''' <param name="pstrURL">
        ''' The base web site url to be used for constructing the service url
        ''' </param>
        ''' <param name="pstrServiceName">
        ''' The service "SVC" name to be used for specifying which service implementation to be called
        ''' </param>
        ''' <returns>
        ''' A valid reference to an ISPFChannelWrapper instance
        ''' </returns>
        ''' <remarks></remarks>
        ''' <exception cref="ArgumentNullException">Thrown if the baseurl or servicename are invalid</exception>
        Public Function CreateChannel(Of T As Class)(ByVal pstrURL As Uri, ByVal pstrServiceName As String) As ISPFChannelWrapper(Of T) Implements ISPFChannelFactoryWrapper.CreateChannel
            ' OriginalString keeps the address exactly as the caller wrote it, so a trailing slash
            ' or any letter case carries into the joined service URL.
            Dim objBinding As Binding
            Dim objServiceURL As Uri

            ' build url from parameters provided.
            objServiceURL = GetServiceURL(pstrURL.OriginalString, pstrServiceName)
            ' The binding is chosen after the URL is built. GetDefaultBinding therefore sees the
            ' final address, including its scheme and any /tcp or /namedPipe suffix.
            objBinding = GetDefaultBinding(objServiceURL)

            Return Me.ChannelFactoryManager.CreateChannel(Of T)(objBinding, objServiceURL)
        End Function

        ''' <summary>
        ''' The primary method consumable by a client to retrieve an ISPFChannelWrapper
        ''' </summary>
        ''' <typeparam name="T">The specific service contract "channel type" to be returned</typeparam>
        ''' <param name="pobjBinding">A valid binding instance</param>
        ''' <param name="pobjServiceURL">A valid Url to be used for the service application.</param>
        ''' <returns>A valid reference to an ISPFChannelWrapper instance</returns>
        ''' <remarks></remarks>
        ''' <exception cref="ArgumentNullException">Thrown if the baseURL or servicename are invalid</exception>
        Public Function CreateChannel(Of T As Class)(ByVal pobjBinding As Binding, ByVal pobjServiceURL As Uri) As ISPFChannelWrapper(Of T) Implements ISPFChannelFactoryWrapper.CreateChannel
            ' The URL is used as given, without .svc or transport suffixes. Null checks for both
            ' arguments happen in the manager.
            Return Me.ChannelFactoryManager.CreateChannel(Of T)(pobjBinding, pobjServiceURL)
        End Function

        ''' <summary>
        ''' Requests a channel factory based on the client channel type and creates a new channel (object)
        ''' </summary>
        ''' <typeparam name="T">The client channel type based on the implemented service contract that the client will use to communicate with the WCF server</typeparam>
        ''' <param name="pobjBinding">The binding object to be used in the factory creation</param>
        ''' <returns>Returns an instance of SPFChannelWrapper, which has the channel that can be used to communicate with WCF server</returns>
        ''' <remarks></remarks>
        ''' <exception cref="ArgumentNullException">Thrown if the baseURL or servicename are invalid</exception>
        Public Function CreateChannel(Of T As Class)(ByVal pstrURL As Uri, ByVal pstrServiceName As String, ByVal pobjBinding As Binding) As ISPFChannelWrapper(Of T) Implements ISPFChannelFactoryWrapper.CreateChannel
            Dim objServiceURL As Uri

            ' build url from parameters provided.
            objServiceURL = GetServiceURL(pstrURL.OriginalString, pstrServiceName)

            ' The URL is built the same way as in the first overload, but the caller's binding
            ' replaces GetDefaultBinding.
            Return Me.ChannelFactoryManager.CreateChannel(Of T)(pobjBinding, objServiceURL)
        End Function

        ''' <summary>
        ''' Closes the channel factory associated with the service contract type T. This method isn't explicitly required
        ''' to be called because the ChannelFactoryManager will close the connection when a channel fault occurs.
        ''' </summary>
        ''' <typeparam name="T">The service contract "Channel Type" to be closed</typeparam>
        ''' <remarks></remarks>
        Public Sub CloseChannelFactory(Of T As Class)() Implements ISPFChannelFactoryWrapper.CloseChannelFactory
            ' The manager's CloseChannelFactory has an empty body, so this call closes no factory.
            Me.ChannelFactoryManager.CloseChannelFactory(Of T)()
        End Sub

        ''' <summary>
        ''' Gets the default binding to use for the service
        ''' </summary>
        ''' <param name="pobjServiceURL">The service URL</param>
        ''' <returns>The Binding instance</returns>
        ''' <remarks>This method needs to be implemented by the derived classes</remarks>
        Public MustOverride Function GetDefaultBinding(ByVal pobjServiceURL As Uri) As Binding _
            Implements ISPFChannelFactoryWrapper.GetDefaultBinding

        ''' <summary>
        ''' Builds the service url from the given baseurl and service name input and 
        ''' returns the URI
        ''' </summary>
        ''' <param name="pstrServerUrl">The web site response url. Example: http://localhost/spfweb</param>
        ''' <param name="pstrServiceName">The service name. Example: ProjectService</param>
        ''' <returns>Uri instance of the service URL</returns>
        ''' <remarks>Converts the web site URL and service name to a Servuce URL.
        ''' For example: If the name is passed as ProjectService and if the serverUrl is specified as
        ''' "http://localhost/spfweb then the server uri will reported as "http://localhost/spfweb/projectservice.svc</remarks>
        Private Function GetServiceURL(ByVal pstrServerUrl As String, ByVal pstrServiceName As String) As Uri
            Dim strServiceUrl As String

            ' Whitespace-only values are rejected along with Nothing and empty strings.
            If String.IsNullOrWhiteSpace(pstrServerUrl) Then Throw New ArgumentNullException("Server URL value provided cannot be empty")
            If String.IsNullOrWhiteSpace(pstrServiceName) Then Throw New ArgumentNullException("Service name procvided cannot be empty")

            strServiceUrl = pstrServerUrl

            If pstrServiceName.EndsWith(".svc", StringComparison.CurrentCultureIgnoreCase) = False Then
                If strServiceUrl.EndsWith("/") = False Then strServiceUrl += Convert.ToString("/")
                strServiceUrl += pstrServiceName & ".svc"
            Else
                If strServiceUrl.EndsWith("/") = False Then
                    strServiceUrl = strServiceUrl + "/"
                End If

                strServiceUrl = strServiceUrl & pstrServiceName
            End If

            If strServiceUrl.StartsWith("net.tcp") Then
                strServiceUrl = strServiceUrl & "/tcp"
            ElseIf strServiceUrl.StartsWith("net.pipe") Then
                strServiceUrl = strServiceUrl & "/namedPipe"
            End If

            ' The Uri constructor throws UriFormatException when the joined string is not a valid
            ' absolute URI.
            Return New Uri(strServiceUrl)
        End Function

#End Region

    End Class

End Namespace
