' Help service that exposes its help controller and offers ShowHelp with no article, with an
' article, or with an article and a sub-article.
Namespace Help.Interfaces
    Public Interface ISPEHelpService

#Region "Properties"
        ReadOnly Property SPEHelpController() As ISPEHelpController
#End Region

#Region "Methods"
        Sub ShowHelp()
        Sub ShowHelp(pstrArticleID As String)
        Sub ShowHelp(pstrArticleID As String, pstrSubArticleID As String)
#End Region

    End Interface
End Namespace
