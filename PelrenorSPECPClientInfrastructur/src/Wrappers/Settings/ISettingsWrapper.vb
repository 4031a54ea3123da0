' Exposes the members of System.Configuration's settings classes, plus access to app settings by
' key.
Imports System.Configuration

Namespace Wrappers.Settings
    Public Interface ISettingsWrapper
        ReadOnly Property Properties() As System.Configuration.SettingsPropertyCollection
        ReadOnly Property PropertyValues() As System.Configuration.SettingsPropertyValueCollection
        ReadOnly Property Provider() As System.Configuration.SettingsProvider
        Default Property Item(ByVal pstrPropertyName As String) As Object
        Sub Reload()
        Sub Save()

        Sub SetAppSetting(ByVal pstrSettingKey As String, ByVal pstrSettingValue As String)
        ''' <summary>
        ''' Takes the expected Type but returns Object, so callers still cast the result.
        ''' </summary>
        Function GetAppSetting(ByVal pstrSettingKey As String, ByVal pobjSettingType As Type) As Object
    End Interface
End Namespace
