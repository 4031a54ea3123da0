' Closeable web-browser view model holding the page URL, the window title and the file extensions
' to open separately.
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports System.Collections.Generic

Namespace WebBrowser.Interfaces
    Public Interface ISPEWebBrowserControlViewModel
        Inherits ISPECloseableViewModel

#Region "Properties"
        Property PageUrl() As String
        Property ListOfFileExtToOpenSeperately() As IEnumerable(Of String)
        Property Title() As String
#End Region

    End Interface
End Namespace
