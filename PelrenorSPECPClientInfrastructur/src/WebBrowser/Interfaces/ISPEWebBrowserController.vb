' Shows a web page; its three parameters match the properties of ISPEWebBrowserControlViewModel.
Imports System.Collections.Generic

Namespace WebBrowser.Interfaces
    Public Interface ISPEWebBrowserController

#Region "Methods"
        Sub ShowWebPage(pstrUrl As String, pobjListOfFileExtToOpenSeperately As IEnumerable(Of String), pstrTitle As String)
#End Region

    End Interface
End Namespace
