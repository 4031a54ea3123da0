' Hosts a desktop client session as a designer component and ties it to the shared configuration
' and user preferences. Show stores the session, event aggregator and UI configuration, subscribes
' to the session's create and multi-query configuration Changed events, and raises
' ConfigurationLoaded with the user's "Client" preference before AfterInitialisation. Close asks
' Closing handlers for consent, builds a "Client" preference element and passes it to OnClose,
' which writes preferences and user options to the server and then releases the session, UI
' configuration and image list before raising Closed. The help file path is resolved lazily on the
' first read of HelpNameSpace.
Imports Microsoft.Practices.Prism.Events
Imports SPF.Client.Configuration
Imports SPF.Client.Forms
Imports SPF.Client.Administration
Imports SPF.Diagnostics
Imports Pelrenor.SPECP.Client.Infrastructure.Events
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Reflection
Imports System.Globalization

Public Class SPFWindowsClient
    Inherits Component
    Implements ISupportInitialize

#Region "Method and properties for use within the designer"

    Public Sub Initialize()

    End Sub

    Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit

    End Sub

    Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        ' Initialize runs only at run time, so a form being edited in the designer never triggers
        ' client setup.
        If Not DesignMode Then
            Initialize()
        End If
    End Sub

    <Browsable(False)> _
    Public Overridable ReadOnly Property ClientUIConfiguration() As ClientUIConfiguration
        Get
            Return mobjClientUIConfiguration
        End Get
    End Property

    <Browsable(False)> _
        Public Overridable Property EventAggregator() As IEventAggregator
        Get
            Return mobjEventAggregator
        End Get
        Set(value As IEventAggregator)
            mobjEventAggregator = value
        End Set
    End Property

    <ComponentModel.Category("SmartPlant Foundation")> Public Property ImageList() As SPFImageList
        Get
            Return mimgSpfImageList
        End Get
        Set(ByVal value As SPFImageList)
            mimgSpfImageList = value
        End Set
    End Property

    <Browsable(False)> Public Property SPFSession() As SPFSession
        Get
            Return mobjSPFSession
        End Get
        Set(ByVal value As SPFSession)
            ' The handlers are detached from the old session before it is replaced, so a stale
            ' session cannot keep calling into this client. Assigning the same session again
            ' removes and re-adds the handlers, leaving one subscription per event.
            If Not mobjSPFSession Is Nothing Then
                RemoveHandler mobjSPFSession.ConfigurationCreate.Changed, AddressOf mobjSPFSession_ConfigurationChanged
                RemoveHandler mobjSPFSession.ConfigurationMultiQuery.Changed, AddressOf mobjSPFSession_ConfigurationChanged
            End If
            mobjSPFSession = value
            If Not mobjSPFSession Is Nothing Then
                AddHandler mobjSPFSession.ConfigurationCreate.Changed, AddressOf mobjSPFSession_ConfigurationChanged
                AddHandler mobjSPFSession.ConfigurationMultiQuery.Changed, AddressOf mobjSPFSession_ConfigurationChanged
            End If
        End Set
    End Property

    <Browsable(False)> Public Property Result() As SPFWindowsClientResult
        Get
            Return mtypResult
        End Get
        Set(ByVal value As SPFWindowsClientResult)
            mtypResult = value
        End Set
    End Property

    <ComponentModel.Category("SmartPlant Foundation")> Public Property SPFConnection() As SPFConnection
        Get
            Return mobjSpfConnection
        End Get
        Set(ByVal value As SPFConnection)
            mobjSpfConnection = value
        End Set
    End Property

    <Browsable(False)> _
    Public Overridable ReadOnly Property IsClosing() As Boolean
        Get
            Return mblnIsClosing
        End Get
    End Property

    <Category("Smartplant Foundation")> Public Overridable ReadOnly Property GetTempFolderPath() As String
        Get
            ' The server's web host and web directory are joined as one folder name under the
            ' system temp path, so each server gets its own temp folder.
            Return System.IO.Path.Combine(System.IO.Path.GetTempPath(), Me.SPFSession.SPFConnection.Servers.SelectedServer.WebHost & Me.SPFSession.SPFConnection.Servers.SelectedServer.WebDirectory)
        End Get
    End Property

    <Browsable(True)> Public Overridable ReadOnly Property HelpNameSpace() As String
        Get
            ' The help path is resolved on first read only. If validation failed or there was no
            ' entry assembly, the flag stays False, so the next read tries again and this returns
            ' an empty string meanwhile.
            If mblnHelpDirValidated = False Then
                ValidateHelpDir()
            End If
            Return mstrHelpNameSpace
        End Get
    End Property

#End Region

#Region "Public Definitions"
    ''' <summary>Defines the results of showing the client.</summary>
    Public Enum SPFWindowsClientResult
        ''' <summary>
        ''' Exit is the default result and is reset at the start of every Show; a handler has to set
        ''' ChangeUser for Show to return it.
        ''' </summary>
        [Exit]
        ChangeUser
    End Enum

#End Region

#Region "Private/Shared/Module variables"
    Private WithEvents mobjSPFSession As SPFSession = Nothing
    Protected mobjClientUIConfiguration As ClientUIConfiguration = Nothing
    Private mtypResult As SPFWindowsClientResult = SPFWindowsClientResult.Exit
    Private mblnIsClosing As Boolean = False

    'Help file variables
    Private mstrHelpNameSpace As String = ""
    Private mblnHelpDirValidated As Boolean = False

    Private mobjQueryConfig As SPFConfiguration
    Private mobjEventAggregator As IEventAggregator
#End Region

#Region "Event Handlers"

    Private Sub mobjSPFSession_ConfigurationChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        ' The sender is the configuration that raised Changed (its OnChange passes itself), so the
        ' cast yields the create or multi-query configuration that changed. The typed override
        ' runs first, then the parameterless one.
        OnConfigurationChange(CType(sender, SPFConfiguration))

        OnConfigurationChange()

    End Sub

    Private Sub mobjSPFSession_ColumnHeadersRequired(sender As Object, e As Schema.Model.ColumnHeadersRequiredEventArgs) Handles mobjSPFSession.ColumnHeadersRequired
        Dim objColumnHeaders As Schema.Interface.ISPFColumnSet

        ' The headers are looked up by the class definition UID of the object asking for them.
        ' When the session has no set for that class, e.ColumnHeaders is left as the caller
        ' supplied it.
        objColumnHeaders = SPFSession.ColumnHeaderCollectionGroup(e.BaseObject.ClassDefinitionUID)
        If Not objColumnHeaders Is Nothing Then
            e.ColumnHeaders = objColumnHeaders
        End If
    End Sub

#End Region

#Region "Protected Member"
    ''' <summary>
    ''' These overridable members are empty here and do nothing unless a derived client overrides
    ''' them.
    ''' </summary>
    Protected Overridable Sub OnConfigurationChange()

    End Sub

    Protected Overridable Sub OnConfigurationChange(ByVal pobjSPFConfiguration As SPFConfiguration)

    End Sub

    Protected Friend Overridable Sub DoMethodInvoked(ByVal pobjMethod As Schema.Model.SPFMethodForRole, ByVal pobjQueryConfig As SPFConfiguration)

    End Sub
    Protected Friend Overridable Sub DoRelationInvoked(ByVal pobjRelation As Schema.Model.EdgeDefForRole, ByVal pobjQueryConfig As SPFConfiguration)

    End Sub
    Protected Friend Overridable Sub DoAllRelationsInvoked(ByVal pobjBaseObject As Schema.Interface.IObject, ByVal pobjQueryConfig As SPFConfiguration)

    End Sub
#End Region

#Region "Events"

    Public Event AfterInitialisation(ByVal sender As SPFWindowsClient)
    Protected Overridable Sub OnAfterInitialisation()
        RaiseEvent AfterInitialisation(Me)
    End Sub

    Public Event Closing(ByVal sender As SPFWindowsClient, ByRef args As CancelEventArgs)
    Protected Overridable Sub OnClosing(ByRef args As CancelEventArgs)
        RaiseEvent Closing(Me, args)
    End Sub

    Protected Overridable Sub OnClose(ByRef args As ClientConfigurationEventArgs)
        Dim objServerRequest As ServerRequest
        Dim objSmartPartXml As XmlDocument
        Dim objContainerElement As XmlElement

        ' Update the user preferences object on the server
        mobjSPFSession.UpdateUserPreferences(args.ClientPrefs)

        ' This runs before mobjSPFSession is cleared further down, because the request needs the
        ' live session and its current user. It sends the user options object, reached through the
        ' user's SPFUserUserOptions relationship, inside a "Container" element to the "Loader"
        ' request.
        objServerRequest = New ServerRequest(mobjSPFSession, "Loader")
        objSmartPartXml = New XmlDocument
        objContainerElement = objSmartPartXml.CreateElement("Container")
        objContainerElement.AppendChild(objSmartPartXml.ImportNode(mobjSPFSession.User.IObject.GetEnd1Relationships.GetRel("SPFUserUserOptions", Schema.Collection.ExpandRelationSource.Client).GetEnd2.GetNode, True))
        objServerRequest.AddQueryElement(objContainerElement)
        objServerRequest.Execute()

        ClientUIConfiguration.Dispose()
        mobjClientUIConfiguration = Nothing
        ' The handlers are removed here directly on the field because the property setter is
        ' bypassed when the field is set to Nothing.
        If Not mobjSPFSession Is Nothing Then
            RemoveHandler mobjSPFSession.ConfigurationCreate.Changed, AddressOf mobjSPFSession_ConfigurationChanged
            RemoveHandler mobjSPFSession.ConfigurationMultiQuery.Changed, AddressOf mobjSPFSession_ConfigurationChanged
        End If
        mobjSPFSession = Nothing
        mimgSpfImageList.Dispose()
        mimgSpfImageList = Nothing
        ' Closed is raised last, after the session and UI resources are released, so its handlers
        ' see a client that is already torn down.
        RaiseEvent Closed(Me)
    End Sub

    Public Event Closed(ByVal sender As SPFWindowsClient)

#End Region

#Region "Public Methods"

    Public Overridable Function Show(ByRef pobjSession As SPFSession, ByRef pobjEventAggregator As IEventAggregator) As SPFWindowsClientResult

        ' Each call to this overload builds a new UI configuration bound to this client. Derived
        ' clients can supply their own through the protected overload.
        Return Show(pobjSession, New ClientUIConfiguration(Me), pobjEventAggregator)
    End Function

    Protected Function Show(ByRef pobjSession As SPFSession, ByVal pobjClientUIConfiguration As ClientUIConfiguration, ByRef pobjEventAggregator As IEventAggregator) As SPFWindowsClientResult
        mobjEventAggregator = pobjEventAggregator
        ' State left over from an earlier Show is reset, so the client can be shown again after a
        ' close.
        Result = SPFWindowsClientResult.Exit
        mblnIsClosing = False
        ' This assigns through the property, so the setter's Changed handlers are attached here.
        SPFSession = pobjSession
        mobjClientUIConfiguration = pobjClientUIConfiguration

        ' Loading preferences has to follow the session assignment, because GetUserPreference is
        ' read from that session.
        LoadConfiguration()

        OnAfterInitialisation()

        ' Result is read after AfterInitialisation, so any value a handler sets during
        ' initialisation is what Show returns.
        Return Result

    End Function

    Private Sub LoadConfiguration()

        ' The "Client" user preference is cast to XmlElement. A missing preference passes Nothing
        ' into the event arguments, and a node of another type makes the cast throw.
        OnConfigurationLoaded(New ClientConfigurationEventArgs(CType(SPFSession.GetUserPreference("Client"), XmlElement)))

    End Sub


    Public Event ConfigurationLoaded(ByVal sender As SPFWindowsClient, ByRef args As ClientConfigurationEventArgs)

    Protected Friend Overridable Sub OnConfigurationLoaded(ByRef args As ClientConfigurationEventArgs)
        RaiseEvent ConfigurationLoaded(Me, args)
    End Sub

    Public Sub Close()

        ' The flag is set before Closing is raised, so a Close called from a Closing handler is
        ' ignored. It is reset when the close is cancelled, so a later Close can try again.
        If Not IsClosing Then

            mblnIsClosing = True

            'First fire the IsClosing event
            Dim objConfirmCloseArgs As New CancelEventArgs(False)
            OnClosing(objConfirmCloseArgs)

            If objConfirmCloseArgs.Cancel = False Then

                Dim objUtility As XmlElement
                Dim nodClientPref As XmlElement
                Dim nodChangeInfo As XmlNode
                ' The "Client" element is created as a child of a "USRPref" wrapper, and only the
                ' inner "Client" element is handed to OnClose as the preferences to store.
                nodClientPref = SPFConnection.GeneralXMLDocument.CreateElement("USRPref")

                objUtility = CType(nodClientPref.AppendChild(SPFConnection.GeneralXMLDocument.CreateElement("Client")), XmlElement)

                nodChangeInfo = SPFConnection.GeneralXMLDocument.CreateElement("DashBoardSideBarPin")
                ' The side bar pin state is recorded only when an event aggregator was given.
                ' Without one, the "Client" element is sent empty.
                If Not EventAggregator Is Nothing Then
                    nodChangeInfo.InnerText = EventAggregator.GetEvent(Of SPEDashBoardPinChanged).PinSideBarMenu.ToString()
                    objUtility.AppendChild(nodChangeInfo)
                End If

                OnClose(New ClientConfigurationEventArgs(objUtility))

            Else
                ' A cancelled close resets the flag, so the client stays open and usable.
                mblnIsClosing = False
            End If
        End If
    End Sub

#End Region

#Region "Help file"

    Private Sub ValidateHelpDir()

        Dim intindex As Integer
        Dim strCulturePrefix As String
        Dim strPath As String
        Dim strAlternatePath As String
        Dim strFile As String

        'Initialize variables and ensure help classes are set up
        Try
            If Not System.Reflection.Assembly.GetEntryAssembly Is Nothing Then
                'Get the culture prefix to be used
                strCulturePrefix = System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName

                ' The folder is cut at the last backslash of the executable path. For example,
                ' "C:\App\Client.exe" gives index 7 and Substring(0, 6), which is "C:\App".
                intindex = System.Reflection.Assembly.GetEntryAssembly.Location.LastIndexOf("\") + 1
                strPath = System.Reflection.Assembly.GetEntryAssembly.Location.Substring(0, (intindex - 1))

                ' 20346 - hunt down the help subdirectory for now
                Tracing.Info(TracingTypes.Client, ": SPFCommonWinUI.ClientClasses.ValidateHelpDir.1 - Culture prefix " & strCulturePrefix)

                strPath = New DirectoryInfo(strPath).FullName

                Tracing.Info(TracingTypes.Client, ": SPFCommonWinUI.ClientClasses.ValidateHelpDir.2 - Directory code running in " & strPath)

                strAlternatePath = strPath
                ' With the example folder and a "de" UI culture, the first choice is
                ' "C:\App\Help\de\" and the fallback is "C:\App\Help\en\".
                strPath = strPath & "\Help\" & strCulturePrefix & "\"
                strAlternatePath &= "\Help\en\"

                strFile = ""

                ' 20346 - log that we are hunting for the help file with the selected path
                Tracing.Info(TracingTypes.Client, ": SPFCommonWinUI.ClientClasses.ValidateHelpDir.3 - Run directory " & strPath)

                'If the directory doesn't exist then try the alternate
                'IF we are in the developement directory then the language directory will be used
                If Not Directory.Exists(strPath) Then
                    strPath = strAlternatePath
                    If Not Directory.Exists(strPath) Then
                        ' SPFException is raised only when neither the culture folder nor the
                        ' English folder exists. It is caught below, so the failure is shown as a
                        ' dialog and the path stays unset.
                        Throw New SPFException(6116, "Location = " & strPath)
                    End If
                End If

                strPath &= "SPFDesktopClient.chm"

                If Not File.Exists(strPath & strFile) Then
                    Throw New SPFException(6128, "Location = " & strPath, "FileName = " & strFile)
                End If

                ' The path is stored, and the validated flag set, only once the help file has been
                ' found on disk.
                mstrHelpNameSpace = strPath & strFile
                mblnHelpDirValidated = True
            End If
        Catch exError As Exception

            ' Any failure, including the two SPFExceptions above, is shown to the user instead of
            ' being thrown to the HelpNameSpace caller.
            ExceptionDialog.ShowException(exError, Me)

        End Try

    End Sub

#End Region

#Region "Obsolete Members"

    Public Sub SetClientUIConfiguration(ByVal pobjSPFWindowsClient As SPFWindowsClient)
        ' The new UI configuration is bound to the client passed in, which does not have to be
        ' this instance.
        mobjClientUIConfiguration = New ClientUIConfiguration(pobjSPFWindowsClient)
    End Sub

#End Region

End Class
