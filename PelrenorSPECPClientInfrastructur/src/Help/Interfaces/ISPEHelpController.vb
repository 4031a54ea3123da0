' Opens the help window, optionally at an article, a sub-article, or a given start page and help
' directory.
Namespace Help.Interfaces
    Public Interface ISPEHelpController

#Region "Methods"
        Sub ShowHelpWindow()
        Sub ShowHelpWindow(pstrArticleID As String)
        Sub ShowHelpWindow(pstrArticleID As String, pstrSubArticleID As String)
        Sub ShowHelpWindow(pstrArticleID As String, pstrSubArticleID As String, pstrStartPage As String, pstrHelpDirectory As String)
#End Region

    End Interface
End Namespace
