' Configuration access: request and responding timeouts, the images directory, the product theme,
' web requests built for a URL, the server list with the selected server, and settings at
' application, local-user and roaming-user scope. Local and roaming settings are read and written
' in both string and generic forms, while application settings are read only through generic
' overloads and written as strings.
Imports Pelrenor.SPECP.Client.Infrastructure.Services.Configuration.Classes
Imports System.Collections.ObjectModel
Imports System.Net

Namespace Services.Configuration.Interfaces
    Public Interface ISPEConfigurationService

#Region "Methods"
        Function GetRequestTimoutMilliseconds() As Integer
        Function GetImagesDirectory() As String
        Function GetProductTheme() As String
        Function RespondingTimeout() As Integer
        Function GetHttpWebRequest(pstrUrl As String) As WebRequest
        Sub UpdateConfigFileSelectedServer(pobjServer As SPFServer)
        Sub SetProductTheme(pstrAppSettingsValue As String)
        ''' <summary>
        ''' Passing a value of T lets the compiler infer T, so callers can omit the (Of T) clause.
        ''' </summary>
        Function GetApplicationSetting(Of T)(pstrSettingKey As String, pobjSettingType As T) As T
        Function GetApplicationSetting(Of T)(pstrSettingKey As String) As T
        Sub SetApplicationSetting(pstrSettingKey As String, pstrSettingValue As String)
        Function GetLocalUserSetting(pstrSettingKey As String) As String
        Function GetLocalUserSetting(Of T)(pstrSettingKey As String) As T
        Sub SetLocalUserSetting(pstrSettingKey As String, pstrSettingValue As String)
        Sub SetLocalUserSetting(Of T)(pstrSettingKey As String, pobjSettingValue As T)
        Function GetRoamingUserSetting(Of T)(pstrSettingKey As String) As T
        Function GetRoamingUserSetting(pstrSettingKey As String) As String
        Sub SetRoamingUserSetting(pstrSettingKey As String, pstrSettingValue As String)
        Sub SetRoamingUserSetting(Of T)(pstrSettingKey As String, pobjSettingValue As T)
#End Region

#Region "Properties"
        Property SelectedServer() As SPFServer
        ReadOnly Property Servers() As ObservableCollection(Of SPFServer)
#End Region

    End Interface
End Namespace
