Imports System.ComponentModel.Composition
Imports System.Configuration
Imports System.IO
Imports System.Xml.Linq
Imports Pelrenor.SPECP.Client.Infrastructure.Wrappers.Settings

''' <summary>
''' The settings store that a host application gives the configuration service: the appSettings
''' of the executable's configuration file, and the user settings that the service registers at
''' run time, kept by UserSettingsFileProvider.
''' </summary>
<Export(GetType(ISettingsWrapper))>
Public Class HostSettings
    Inherits ApplicationSettingsBase
    Implements ISettingsWrapper

    ''' <summary>
    ''' One provider instance is created with the object and serves this settings object. The
    ''' constructor initializes and registers it, and the Provider property hands out the same
    ''' instance.
    ''' </summary>
    Private ReadOnly mobjProvider As New UserSettingsFileProvider()

    Public Sub New()
        ' Initialize has to run before the provider is used. Passing Nothing as the configuration
        ' sets no extra provider attributes.
        mobjProvider.Initialize("UserSettingsFileProvider", Nothing)
        ' Adding the provider to Providers lets properties registered at run time name it as their
        ' provider through Provider.
        Providers.Add(mobjProvider)
    End Sub

    ''' <summary>
    ''' Overridden only to expose the base collection through ISettingsWrapper; the behaviour stays
    ''' the base class's.
    ''' </summary>
    Public Overrides ReadOnly Property Properties As SettingsPropertyCollection Implements ISettingsWrapper.Properties
        Get
            Return MyBase.Properties
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyValues As SettingsPropertyValueCollection Implements ISettingsWrapper.PropertyValues
        Get
            Return MyBase.PropertyValues
        End Get
    End Property

    Public ReadOnly Property Provider As SettingsProvider Implements ISettingsWrapper.Provider
        Get
            Return mobjProvider
        End Get
    End Property

    ''' <summary>
    ''' Passes straight through to the base indexer. Reading a name that is not a registered
    ''' property fails in the base class.
    ''' </summary>
    Default Public Overrides Property Item(pstrPropertyName As String) As Object Implements ISettingsWrapper.Item
        Get
            Return MyBase.Item(pstrPropertyName)
        End Get
        Set(value As Object)
            MyBase.Item(pstrPropertyName) = value
        End Set
    End Property

    ''' <summary>
    ''' Declared Shadows, so calls through ISettingsWrapper or on HostSettings run the base Reload.
    ''' That drops the loaded values, so the next read goes back to the providers.
    ''' </summary>
    Public Shadows Sub Reload() Implements ISettingsWrapper.Reload
        MyBase.Reload()
    End Sub

    ''' <summary>
    ''' The base Save hands changed values to their providers. For properties served by
    ''' mobjProvider, that ends in UserSettingsFileProvider.SetPropertyValues.
    ''' </summary>
    Public Shadows Sub Save() Implements ISettingsWrapper.Save
        MyBase.Save()
    End Sub

    ''' <summary>
    ''' Writes to the executable's configuration file, not to the user settings. Remove followed by
    ''' Add replaces any earlier value of the key. Save(Modified) writes only what changed, and
    ''' RefreshSection makes the next ConfigurationManager.AppSettings read see the new value
    ''' instead of the cached section.
    ''' </summary>
    Public Sub SetAppSetting(pstrSettingKey As String, pstrSettingValue As String) Implements ISettingsWrapper.SetAppSetting
        Dim objConfig As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        objConfig.AppSettings.Settings.Remove(pstrSettingKey)
        objConfig.AppSettings.Settings.Add(pstrSettingKey, pstrSettingValue)
        objConfig.Save(ConfigurationSaveMode.Modified)
        ConfigurationManager.RefreshSection("appSettings")
    End Sub

    ''' <summary>
    ''' A missing key gives Nothing, not a converted default. The conversion uses invariant culture,
    ''' so "1.5" becomes the Double 1.5 whatever the user's locale. A value the target type cannot
    ''' parse makes ChangeType throw.
    ''' </summary>
    Public Function GetAppSetting(pstrSettingKey As String, pobjSettingType As Type) As Object Implements ISettingsWrapper.GetAppSetting
        Dim strValue As String = ConfigurationManager.AppSettings(pstrSettingKey)
        If strValue Is Nothing Then Return Nothing
        Return Convert.ChangeType(strValue, pobjSettingType, Globalization.CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>
''' Keeps user settings in two small XML files: the roaming ones under the user's application data,
''' the local ones under the local application data (Mono's own local-file provider writes roaming
''' settings but does not read them back). Folder, when set, puts both files in that folder.
''' </summary>
Public Class UserSettingsFileProvider
    Inherits SettingsProvider

    ''' <summary>
    ''' Shared, so setting it redirects the files of every instance. Nothing keeps the per-user
    ''' application-data locations.
    ''' </summary>
    Public Shared Property Folder As String

    Public Overrides Property ApplicationName As String = "InfrastructureExample"

    ''' <summary>
    ''' With Folder set to C:\s, a roaming lookup gives C:\s\roaming.xml. Without Folder, both files
    ''' are named user-settings.xml and are kept apart by their parent folders,
    ''' ApplicationData\InfrastructureExample and LocalApplicationData\InfrastructureExample.
    ''' </summary>
    Private Function FilePath(pblnRoaming As Boolean) As String
        If Folder IsNot Nothing Then Return Path.Combine(Folder, If(pblnRoaming, "roaming.xml", "local.xml"))
        Dim enumFolder = If(pblnRoaming, Environment.SpecialFolder.ApplicationData, Environment.SpecialFolder.LocalApplicationData)
        Return Path.Combine(Environment.GetFolderPath(enumFolder), ApplicationName, "user-settings.xml")
    End Function

    ''' <summary>
    ''' Only a SettingsManageabilityAttribute set to Roaming makes a property roaming. A property
    ''' without the attribute is stored in the local file.
    ''' </summary>
    Private Shared Function IsRoaming(pobjProperty As SettingsProperty) As Boolean
        Dim objManageability = TryCast(pobjProperty.Attributes(GetType(SettingsManageabilityAttribute)), SettingsManageabilityAttribute)
        Return objManageability IsNot Nothing AndAlso objManageability.Manageability = SettingsManageability.Roaming
    End Function

    ''' <summary>
    ''' A missing file reads as an empty store. Each setting element's name attribute becomes the
    ''' key and its text the value. A duplicate name makes ToDictionary throw, and an element
    ''' without a name attribute fails on .Value.
    ''' </summary>
    Private Function Load(pblnRoaming As Boolean) As Dictionary(Of String, String)
        Dim strFile As String = FilePath(pblnRoaming)
        If Not File.Exists(strFile) Then Return New Dictionary(Of String, String)
        Return XDocument.Load(strFile).Root.Elements("setting").ToDictionary(Function(x) x.Attribute("name").Value, Function(x) x.Value)
    End Function

    ''' <summary>
    ''' Reads both files once per call and picks the store by IsRoaming: index 0 is local and index
    ''' 1 is roaming. A property absent from its file still gets a SettingsPropertyValue with no
    ''' SerializedValue, so its value comes from the property's default. Binary settings are stored
    ''' as Base64 and are turned back into bytes here.
    ''' </summary>
    Public Overrides Function GetPropertyValues(context As SettingsContext, collection As SettingsPropertyCollection) As SettingsPropertyValueCollection
        Dim objValues As New SettingsPropertyValueCollection()
        Dim objStores = {Load(False), Load(True)}
        For Each objProperty As SettingsProperty In collection
            Dim objValue As New SettingsPropertyValue(objProperty)
            Dim strStored As String = Nothing
            If objStores(If(IsRoaming(objProperty), 1, 0)).TryGetValue(objProperty.Name, strStored) Then
                objValue.SerializedValue = If(objProperty.SerializeAs = SettingsSerializeAs.Binary, CObj(Convert.FromBase64String(strStored)), strStored)
                ' Marks a value just read from disk as unchanged, so it is not treated as
                ' modified.
                objValue.IsDirty = False
            End If
            objValues.Add(objValue)
        Next
        Return objValues
    End Function

    ''' <summary>
    ''' Makes two passes, local first and then roaming. Each pass loads its file, merges in only the
    ''' values whose roaming flag matches and that carry UserScopedSettingAttribute, then rewrites
    ''' the whole file. Entries not in the collection stay as loaded, and application-scoped values
    ''' are never written here.
    ''' </summary>
    Public Overrides Sub SetPropertyValues(context As SettingsContext, collection As SettingsPropertyValueCollection)
        For Each blnRoaming As Boolean In {False, True}
            Dim objStore = Load(blnRoaming)
            For Each objValue As SettingsPropertyValue In collection
                If IsRoaming(objValue.Property) <> blnRoaming OrElse Not objValue.Property.Attributes.Contains(GetType(UserScopedSettingAttribute)) Then Continue For
                Dim objSerialized As Object = objValue.SerializedValue
                If objSerialized Is Nothing Then
                    objStore.Remove(objValue.Name)
                Else
                    ' Byte arrays become Base64 text, which GetPropertyValues decodes again. Any
                    ' other value is stored through CStr.
                    objStore(objValue.Name) = If(TypeOf objSerialized Is Byte(), Convert.ToBase64String(DirectCast(objSerialized, Byte())), CStr(objSerialized))
                End If
            Next
            Dim strFile As String = FilePath(blnRoaming)
            ' CreateDirectory does nothing when the folder already exists, so the first save also
            ' creates the application folder.
            Directory.CreateDirectory(Path.GetDirectoryName(strFile))
            Call New XDocument(New XElement("settings", objStore.Select(Function(p) New XElement("setting", New XAttribute("name", p.Key), p.Value)))).Save(strFile)
        Next
    End Sub
End Class
