Imports System.Collections.Generic

Namespace WebBrowser.Interfaces
    ''' <summary>
    ''' Defines a one-method service contract that shows a web page, given its URL, a title and a
    ''' list of file extensions.
    ''' </summary>
    Public Interface ISPEWebBrowserService
        ''' <summary>
        ''' Same signature as ISPEWebBrowserController.ShowWebPage.
        ''' </summary>
        Sub ShowWebPage(pstrUrl As String, pobjListOfFileExtToOpenSeperately As IEnumerable(Of String), pstrTitle As String)
    End Interface
End Namespace
