' Manages the client's list of SPF servers and its typed user settings, exported through MEF as
' one shared instance. The server list is built lazily the first time Servers or SelectedServer is
' read. Entries from the executable's connectionInfo configuration section are added first, then
' the user's saved roaming list, and the last selected name is then matched back to a server.
' Every change to the collection goes through UpdateServerConfig, which adjusts the selection and
' writes the whole list back as a roaming setting. User settings are registered on the settings
' wrapper at run time the first time a key is read or written, and their type, scope and storage
' format are fixed at that moment.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel.Composition
Imports System.Configuration
Imports System.Linq
Imports System.Net
Imports Pelrenor.SPECP.Client.Infrastructure.Services.Configuration.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Wrappers.Settings
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

Namespace Services.Configuration.Classes

    ''' <summary>
    ''' Shared creation means every importer gets the same instance, so the cached server list and
    ''' the selection are common to all of them.
    ''' </summary>
    <Export(GetType(ISPEConfigurationService))>
    <PartCreationPolicy(CreationPolicy.Shared)>
    Public Class SPEConfigurationService
        Implements ISPEConfigurationService

        ''' <summary>
        '''   Defines the local machine / local user setting scope
        ''' </summary>
        Private Enum SettingScope
            ''' <summary>
            ''' Both scopes are user-scoped; Roaming differs from Local only in that a newly
            ''' registered roaming property also gets a roaming manageability attribute.
            ''' </summary>
            Local = 0
            Roaming
        End Enum

        ''' <summary>
        ''' Declared WithEvents so that assigning a collection here hooks its CollectionChanged
        ''' event to UpdateServerConfig. It stays Nothing until the first read of Servers or
        ''' SelectedServer triggers GetServers.
        ''' </summary>
        Private WithEvents mobjServers As ObservableCollection(Of SPFServer) = Nothing
        ''' <summary>
        ''' Changed freely by the setter and by UpdateServerConfig. GetServers fills it from the
        ''' saved name only when it is still Nothing, so a server set before loading is kept.
        ''' </summary>
        Dim mobjSelectedServer As SPFServer = Nothing
        ''' <summary>
        ''' Resolved by MEF and created on first access through SettingsWrapper, so the wrapper is
        ''' not touched until a setting is actually read or written.
        ''' </summary>
        <Import(GetType(ISettingsWrapper))>
        Private mobjSettingsWrapper As Lazy(Of ISettingsWrapper)


        Public Property SelectedServer As SPFServer Implements ISPEConfigurationService.SelectedServer
            Get
                ' Loading the list here also restores the last selected server from settings, so a
                ' caller that reads SelectedServer before Servers still sees the saved choice.
                If mobjServers Is Nothing Then
                    mobjServers = GetServers()
                End If
                Return mobjSelectedServer
            End Get
            Set(value As SPFServer)

                ' Only the field changes and nothing is persisted, so a choice survives a restart
                ' only when it goes through UpdateConfigFileSelectedServer.
                mobjSelectedServer = value
            End Set
        End Property

        Public ReadOnly Property Servers As ObservableCollection(Of SPFServer) Implements ISPEConfigurationService.Servers
            Get
                If mobjServers Is Nothing Then
                    mobjServers = GetServers()
                End If
                Return mobjServers
            End Get
        End Property

        ''' <summary>
        ''' Provides a reference to the wrapper object for the <see cref="ISettingsWrapper">SPEPS.Settings</see>
        ''' class.
        ''' </summary>
        Private ReadOnly Property SettingsWrapper As ISettingsWrapper
            Get
                Return mobjSettingsWrapper.Value
            End Get
        End Property

        ''' <summary>
        ''' Sets the selection, saves its name as the roaming SelectedServerName setting and, when
        ''' the server is in the list, writes it back into its own slot. That assignment raises a
        ''' Replace change on the collection, which makes UpdateServerConfig save the whole server
        ''' list as well. A Nothing argument fails when its Name is read, after the selection has
        ''' already been cleared.
        ''' </summary>
        Public Sub UpdateConfigFileSelectedServer(pobjServer As SPFServer) Implements ISPEConfigurationService.UpdateConfigFileSelectedServer
            SelectedServer = pobjServer
            SetRoamingUserSetting(Of String)("SelectedServerName", pobjServer.Name)

            ' Reading Servers here loads the list if needed, so the mobjServers access on the next
            ' line is not Nothing.
            If (Servers.IndexOf(pobjServer) > -1) Then
                mobjServers(mobjServers.IndexOf(pobjServer)) = pobjServer
            End If
        End Sub

        ''' <summary>
        ''' Builds the list keyed by server name, and the first entry for a name wins: a configured
        ''' default named "A" hides a saved user server also named "A". Name keys are compared
        ''' case-sensitively, while the saved selection is matched ignoring case.
        ''' </summary>
        Private Function GetServers() As ObservableCollection(Of SPFServer)
            Dim lobjServers As ObservableCollection(Of SPFServer)
            Dim mobjServerDirectory As New Dictionary(Of String, SPFServer)
            Dim larrObjServers As SPFServer()

            For Each lobjModifiedServer As SPFServer In GetDefaultServers()
                If Not mobjServerDirectory.ContainsKey(lobjModifiedServer.Name) Then
                    mobjServerDirectory.Add(lobjModifiedServer.Name, lobjModifiedServer)
                End If
            Next
            ' UpdateServerConfig saves this as an XML-serialized array. It is Nothing when the
            ' user has never saved a list.
            larrObjServers = GetRoamingUserSetting(Of SPFServer())("SPFServers")
            If larrObjServers IsNot Nothing Then
                ' Loop through and add each server
                For Each lobjServer As SPFServer In larrObjServers
                    ' Every server read from the user setting is marked editable, including copies
                    ' of configured defaults that were saved along with the list.
                    lobjServer.Editable = True
                    If Not mobjServerDirectory.ContainsKey(lobjServer.Name) Then

                        mobjServerDirectory.Add(lobjServer.Name, lobjServer)
                    End If
                Next
            End If

            ' Get the last selected server
            If mobjSelectedServer Is Nothing Then
                Dim lstrLastUsed = GetRoamingUserSetting(Of String)("SelectedServerName")
                If Not String.IsNullOrEmpty(lstrLastUsed) Then
                    ' Gives Nothing when no server of that name remains, which leaves no
                    ' selection.
                    mobjSelectedServer = (From lobjSelectedServer In mobjServerDirectory.Values
                                          Where lobjSelectedServer.Name.Equals(lstrLastUsed, StringComparison.InvariantCultureIgnoreCase)
                                          Select lobjSelectedServer).FirstOrDefault
                End If


            End If

            ' Returning a new collection lets the callers assign it to mobjServers, and that
            ' assignment is what attaches the change handler.
            lobjServers = New ObservableCollection(Of SPFServer)(mobjServerDirectory.Values)
            Return lobjServers

        End Function

        ''' <summary>
        ''' Reads the connectionInfo section from the running executable's configuration file and
        ''' turns each entry into a server. If the section is absent, GetSection returns Nothing and
        ''' reading Servers from it fails.
        ''' </summary>
        Private Function GetDefaultServers() As List(Of SPFServer)
            Dim listObjServers As New List(Of SPFServer)
            Dim vobjDllConfig As System.Configuration.Configuration = System.Configuration.ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
            Dim objConnecionInfoSection As ConnectionInfo = vobjDllConfig.GetSection("connectionInfo")
            Dim objServerConfigList As ConnectionServersCollection = objConnecionInfoSection.Servers

            For Each objServer As ConnectionServer In objServerConfigList
                ' The config entry's SPFServer value supplies the web host. Editable False marks
                ' these apart from servers read back from the user setting.
                listObjServers.Add(New SPFServer(objServer.Name, objServer.SPFServer, objServer.SPFWebDir, False, objServer.IsTrusted, objServer.IsSecure))
            Next
            Return listObjServers
        End Function

        ''' <summary>
        ''' Runs for every change to the current server collection. An Add selects each new item in
        ''' turn, so after a multi-item add the last one is selected. A Remove selects the first
        ''' remaining server, or leaves the selection unchanged when the list is now empty. Every
        ''' action, Replace and Reset included, ends by saving the full list.
        ''' </summary>
        Private Sub UpdateServerConfig(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs) Handles mobjServers.CollectionChanged
            ' Handle new server addition to the set of servers but this should occur
            ' after a successful login attempt
            If e.Action = NotifyCollectionChangedAction.Add Then
                For Each lobjNewServer As SPFServer In e.NewItems
                    SelectedServer = lobjNewServer
                Next
            ElseIf e.Action = NotifyCollectionChangedAction.Remove Then

                If Servers.Any Then
                    SelectedServer = Servers(0)
                End If

            End If


            ' Stored as SPFServer() under SPFServers. Because SPFServer implements
            ' IXmlSerializable, the property is registered with XML serialization when it is first
            ' created.
            SetRoamingUserSetting("SPFServers", mobjServers.ToArray)


        End Sub

        ''' <summary>
        ''' Reads the timeout as text so that a missing or malformed value falls back to a default:
        ''' "30000" returns 30000, while "" or "30s" returns 60000.
        ''' </summary>
        Public Function GetRequestTimoutMilliseconds() As Integer Implements ISPEConfigurationService.GetRequestTimoutMilliseconds
            Dim lintResult As Integer = 0
            Dim lstrTimeout As String = GetApplicationSetting(Of String)("IsResponding.Timeout")

            If String.IsNullOrWhiteSpace(lstrTimeout) OrElse Not Integer.TryParse(lstrTimeout, lintResult) Then
                ' Default to 60 seconds
                lintResult = 60000
            End If

            Return lintResult
        End Function

        ''' <summary>
        ''' This is a helper function to create web requests
        ''' </summary>
        ''' <param name="pstrUrl">The target url</param>
        ''' <returns>An HTTP web request for the target url</returns>
        Public Function GetHttpWebRequest(ByVal pstrUrl As String) As WebRequest Implements ISPEConfigurationService.GetHttpWebRequest
            ' HttpWebRequest.Create is WebRequest.Create, so a URL whose scheme does not produce
            ' an HttpWebRequest, such as file:, fails the cast with InvalidCastException.
            Return CType(HttpWebRequest.Create(pstrUrl), HttpWebRequest)
        End Function

        Public Function RespondingTimeout() As Integer Implements ISPEConfigurationService.RespondingTimeout

            ' Uses the same key as GetRequestTimoutMilliseconds but has no fallback: a missing
            ' setting returns 0 rather than 60000.
            Return GetApplicationSetting(Of Integer)("IsResponding.Timeout")

        End Function

        ''' <summary>
        ''' Sets the current theme
        ''' </summary>
        ''' <param name="pstrAppSettingsValue">The value stored as the current theme</param>
        Public Sub SetProductTheme(ByVal pstrAppSettingsValue As String) Implements ISPEConfigurationService.SetProductTheme
            ' The theme is stored per user in roaming scope and saved at once.
            SetRoamingUserSetting("CurrentTheme", pstrAppSettingsValue)
        End Sub

        ''' <summary>
        ''' Gets the current theme
        ''' </summary>
        ''' <returns> The current theme </returns>
        Public Function GetProductTheme() As String Implements ISPEConfigurationService.GetProductTheme

            Return GetRoamingUserSetting(Of String)("CurrentTheme")

        End Function

        Public Function GetImagesDirectory() As String Implements ISPEConfigurationService.GetImagesDirectory

            Return GetApplicationSetting(Of String)("ImageDir")

        End Function

        ''' <summary>
        ''' Returns the default of T when the wrapper finds nothing, for example 0 for Integer or
        ''' Nothing for String.
        ''' </summary>
        Public Function GetApplicationSetting(Of T)(pstrSettingKey As String) As T Implements ISPEConfigurationService.GetApplicationSetting

            If String.IsNullOrWhiteSpace(pstrSettingKey) Then
                ' Whitespace-only keys are rejected as well as Nothing.
                Throw New ArgumentNullException("pstrAppSettingKey")
            End If

            Dim lobjSettingValue As Object = Nothing
            Dim lobjAppSettingValue As T


            lobjAppSettingValue = Nothing

            ' Load the setting from the configuration file
            lobjSettingValue = SettingsWrapper.GetAppSetting(pstrSettingKey, GetType(T))
            If lobjSettingValue IsNot Nothing Then
                lobjAppSettingValue = CType(lobjSettingValue, T)
            End If

            Return lobjAppSettingValue

        End Function

        ''' <summary>
        ''' The supplied default is used only when the wrapper returns Nothing. A value of a
        ''' different runtime type makes DirectCast throw instead of falling back.
        ''' </summary>
        Public Function GetApplicationSetting(Of T)(pstrSettingKey As String, pobjDefaultValue As T) As T Implements ISPEConfigurationService.GetApplicationSetting

            If String.IsNullOrWhiteSpace(pstrSettingKey) Then
                Throw New ArgumentNullException("pstrAppSettingKey")
            End If

            Dim lobjSettingValue As Object = Nothing
            Dim lobjAppSettingValue As T


            lobjAppSettingValue = Nothing

            ' Load the setting from the configuration file
            lobjSettingValue = SettingsWrapper.GetAppSetting(pstrSettingKey, GetType(T))
            If lobjSettingValue IsNot Nothing Then
                lobjAppSettingValue = DirectCast(lobjSettingValue, T)
            Else
                lobjAppSettingValue = pobjDefaultValue
            End If

            Return lobjAppSettingValue

        End Function

        ''' <summary>
        ''' Both the key and the value must contain non-whitespace text, so an application setting
        ''' cannot be blanked through this method.
        ''' </summary>
        Public Sub SetApplicationSetting(pstrSettingKey As String, pstrSettingValue As String) Implements ISPEConfigurationService.SetApplicationSetting

            If (String.IsNullOrWhiteSpace(pstrSettingKey)) Then
                Throw New ArgumentNullException("Setting key cannot be null")
            ElseIf (String.IsNullOrWhiteSpace(pstrSettingValue)) Then
                Throw New ArgumentNullException("Setting value cannot be null")
            End If

            SettingsWrapper.SetAppSetting(pstrSettingKey, pstrSettingValue)

        End Sub

        ''' <summary>
        ''' The local and roaming accessors below differ only in the scope passed down. The string
        ''' overloads just fix T as String.
        ''' </summary>
        Public Function GetLocalUserSetting(ByVal pstrSettingKey As String) As String Implements ISPEConfigurationService.GetLocalUserSetting
            Return GetLocalUserSetting(Of String)(pstrSettingKey)
        End Function

        Public Function GetLocalUserSetting(Of T)(ByVal pstrSettingKey As String) As T Implements ISPEConfigurationService.GetLocalUserSetting
            Return OnGetUserSetting(Of T)(pstrSettingKey, SettingScope.Local)
        End Function

        Public Sub SetLocalUserSetting(ByVal pstrSettingKey As String, ByVal pobjSettingValue As String) Implements ISPEConfigurationService.SetLocalUserSetting
            SetLocalUserSetting(Of String)(pstrSettingKey, pobjSettingValue)
        End Sub

        Public Sub SetLocalUserSetting(Of T)(ByVal pstrSettingKey As String, ByVal pobjSettingValue As T) Implements ISPEConfigurationService.SetLocalUserSetting
            OnSetUserSetting(Of T)(pstrSettingKey, pobjSettingValue, SettingScope.Local)
        End Sub

        Public Function GetRoamingUserSetting(ByVal pstrSettingKey As String) As String Implements ISPEConfigurationService.GetRoamingUserSetting
            Return GetRoamingUserSetting(Of String)(pstrSettingKey)
        End Function

        Public Function GetRoamingUserSetting(Of T)(ByVal pstrSettingKey As String) As T Implements ISPEConfigurationService.GetRoamingUserSetting
            Return OnGetUserSetting(Of T)(pstrSettingKey, SettingScope.Roaming)
        End Function

        Public Sub SetRoamingUserSetting(ByVal pstrSettingKey As String, ByVal pstrSettingValue As String) Implements ISPEConfigurationService.SetRoamingUserSetting
            SetRoamingUserSetting(Of String)(pstrSettingKey, pstrSettingValue)
        End Sub

        Public Sub SetRoamingUserSetting(Of T)(ByVal pstrSettingKey As String, ByVal pobjSettingValue As T) Implements ISPEConfigurationService.SetRoamingUserSetting
            OnSetUserSetting(Of T)(pstrSettingKey, pobjSettingValue, SettingScope.Roaming)
        End Sub

        ''' <summary>
        ''' Reads through TryGetUserSetting, which registers the key with type T and the given scope
        ''' if the key is new. A stored value of another type is ignored and the default of T is
        ''' returned, so a key first registered as String and later read as Integer yields 0. A
        ''' whitespace-only key passes the check here but finds nothing, which also gives the
        ''' default.
        ''' </summary>
        Private Function OnGetUserSetting(Of T)(pstrSettingKey As String, pobjScope As SettingScope) As T
            ' Verify Parameters
            If (String.IsNullOrEmpty(pstrSettingKey)) Then
                Throw New ArgumentNullException("Setting key cannot be null")
            End If

            ' Create the return value
            Dim lResult = CType(Nothing, T)

            ' Load the setting from the configuration file
            Dim lobjSettingValue = CType(Nothing, Object)
            TryGetUserSetting(GetType(T), pobjScope, pstrSettingKey, lobjSettingValue)

            ' Setting exists
            If lobjSettingValue IsNot Nothing Then
                ' Verify the setting value is of the correct type
                If (TypeOf (lobjSettingValue) Is T) Then
                    ' Assign the return value 
                    lResult = CType(lobjSettingValue, T)
                End If
            End If

            ' Return the value
            Return lResult
        End Function

        ''' <summary>
        ''' Rejects Nothing and any type that is neither marked serializable nor implements
        ''' ISerializable or IXmlSerializable. It then registers the key if needed and saves
        ''' immediately.
        ''' </summary>
        Private Sub OnSetUserSetting(Of T)(pstrSettingKey As String, pobjSettingValue As T, pobjScope As SettingScope)
            ' Verify Parameters
            If (String.IsNullOrEmpty(pstrSettingKey)) Then
                Throw (New ArgumentNullException("Setting key cannot be null"))
            ElseIf (pobjSettingValue Is Nothing) Then
                Throw (New ArgumentNullException("Setting value cannot be null"))
            ElseIf (Not GetType(T).IsSerializable AndAlso Not (GetType(T).GetInterfaces.Contains(GetType(ISerializable))) AndAlso Not (GetType(T).GetInterfaces.Contains(GetType(IXmlSerializable)))) Then
                Throw (New ArgumentException("'" & GetType(T).FullName & "' is not a valid setting value type. Values must be serializable.", GetType(T).FullName))
            End If

            ' Create the app properties
            AddOrUpdateDynamicUserSetting(GetType(T), pobjScope, pstrSettingKey, CType(pobjSettingValue, Object), True)

        End Sub

        ''' <summary>
        ''' Chooses how the settings provider stores a new property. Strings and value types are
        ''' stored as String; IXmlSerializable types or arrays of them as Xml; serializable types or
        ''' arrays of ISerializable elements as Binary; anything else as String. For example,
        ''' SPFServer() is stored as Xml because its element type implements IXmlSerializable.
        ''' </summary>
        Private Function GetSerializationType(pobjSettingType As Type) As SettingsSerializeAs
            Dim lResult = SettingsSerializeAs.String

            ' Determine the default storage type by the value data type
            ' Strings and value Types should be stored as plain text
            If pobjSettingType Is GetType(String) OrElse pobjSettingType.IsValueType Then
                lResult = SettingsSerializeAs.String
                ' Check for XML Serializable values
            ElseIf pobjSettingType.GetInterfaces.Contains(GetType(IXmlSerializable)) OrElse (pobjSettingType.IsArray AndAlso (pobjSettingType.GetElementType.GetInterfaces.Contains(GetType(IXmlSerializable)))) Then
                lResult = SettingsSerializeAs.Xml
                ' Anything else should be stored as binary
            ElseIf pobjSettingType.IsSerializable OrElse pobjSettingType.GetInterfaces.Contains(GetType(ISerializable)) OrElse (pobjSettingType.IsArray AndAlso (pobjSettingType.GetElementType.GetInterfaces.Contains(GetType(ISerializable)))) Then
                lResult = SettingsSerializeAs.Binary
            End If

            Return lResult
        End Function

        ''' <summary>
        ''' Type, scope and storage format are fixed when the key is first registered, and later
        ''' calls with another type or scope reuse the existing property unchanged. With
        ''' pblnSaveChanges False, as used when reading, the property is only registered and loaded;
        ''' no value is written or saved.
        ''' </summary>
        Private Sub AddOrUpdateDynamicUserSetting(pobjSettingType As Type, pobjScope As SettingScope,
                                                  pstrSettingsKey As String, pobjSettingValue As Object,
                                                  pblnSaveChanges As Boolean)
            ' Create the app properties
            If (Not String.IsNullOrWhiteSpace(pstrSettingsKey)) Then
                Dim lobjSettingProperty = CType(Nothing, SettingsProperty)
                lobjSettingProperty = SettingsWrapper.Properties(pstrSettingsKey)

                If (lobjSettingProperty Is Nothing) Then
                    ' Identify the default storage type
                    Dim lobjSerializationType = GetSerializationType(pobjSettingType)

                    ' Register the setting value with the application
                    Dim lobjProvider = SettingsWrapper.Provider
                    Dim lNewProperty As New SettingsProperty(pstrSettingsKey)
                    With lNewProperty
                        .PropertyType = pobjSettingType
                        .Provider = lobjProvider
                        .DefaultValue = Nothing
                        .IsReadOnly = False
                        ' Marking the property user-scoped lets the provider store and save it per
                        ' user.
                        .Attributes.Add(GetType(UserScopedSettingAttribute), New UserScopedSettingAttribute())

                        ' If used for the roaming cope then set the manageability 
                        ' attribute to return the value even when roaming is disabled
                        If (pobjScope = SettingScope.Roaming) Then
                            .Attributes.Add(GetType(SettingsManageabilityAttribute), New SettingsManageabilityAttribute(SettingsManageability.Roaming))
                        End If

                        ' Set the preferred serialization type
                        .SerializeAs = lobjSerializationType
                    End With

                    ' Register the property with the object
                    SettingsWrapper.Properties.Add(lNewProperty)
                    ' Reload makes the wrapper read values from its store again, so the new
                    ' property gets a PropertyValues entry that holds any previously saved value.
                    SettingsWrapper.Reload()
                End If
            End If

            ' Get the setting value (just makes sure that the value is present)
            Dim lobjResult = SettingsWrapper.Item(pstrSettingsKey)

            ' Update the value (if a value is provided)
            Dim lobjProperty = SettingsWrapper.PropertyValues(pstrSettingsKey)
            ' The value is assigned only when saving, so a registration made during a read never
            ' overwrites the stored value.
            If (lobjProperty IsNot Nothing AndAlso pblnSaveChanges) Then
                lobjProperty.PropertyValue = pobjSettingValue
            End If

            ' Save the settings file (if requested)
            If (pblnSaveChanges) Then
                ' Saving happens on every set, so each SetLocalUserSetting or
                ' SetRoamingUserSetting call is persisted immediately.
                SettingsWrapper.Save()
            End If
        End Sub

        ''' <summary>
        ''' Attempts to retrieve the specified setting from the settings collection
        ''' </summary>
        ''' <param name="pstrSettingsKey">The settings key to resolve</param>
        ''' <param name="robjSettingsValue">A return value containing the setting's value</param>
        ''' <returns>Returns a value indicating whether or not the setting was found</returns>
        Private Function TryGetUserSetting(pobjSettingType As Type, pobjScope As SettingScope,
                                           pstrSettingsKey As String, ByRef robjSettingsValue As Object) As Boolean

            ' Returns True only when a non-Nothing value is stored. Registering a missing key here
            ' does not save anything.
            Dim lResult = False

            ' Create the app properties
            If (Not String.IsNullOrWhiteSpace(pstrSettingsKey)) Then
                Dim lobjSettingProperty = CType(Nothing, SettingsProperty)
                lobjSettingProperty = SettingsWrapper.Properties(pstrSettingsKey)

                ' If the property is not found then create it (this is necessary because there is 
                ' currently no way to specify dynamic settings via the property system)
                If (lobjSettingProperty Is Nothing) Then
                    AddOrUpdateDynamicUserSetting(pobjSettingType, pobjScope, pstrSettingsKey, Nothing, False)
                End If

                ' Get the setting value (just makes sure that the value is present and valid)
                Dim lobjProperty = SettingsWrapper.PropertyValues(pstrSettingsKey)
                If (lobjProperty IsNot Nothing) Then
                    If (lobjProperty.PropertyValue IsNot Nothing) Then
                        ' The value is read through the indexer after the check, so it comes back
                        ' as the type the property was registered with.
                        robjSettingsValue = SettingsWrapper.Item(pstrSettingsKey)
                        lResult = True
                    End If
                End If
            End If

            Return lResult
        End Function

    End Class

End Namespace
