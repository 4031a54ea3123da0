Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces

Namespace Shell.Interfaces
    ''' <summary>
    ''' Titles, help article IDs and shell flags are all read-write here. ISPEHomeModule exposes
    ''' ProductTitle, ScreenTitle and ScreenSubTitle read-only.
    ''' </summary>
    Public Interface ISPEShellViewModel
        Inherits ISPECloseableViewModel

#Region "Methods"
        ''' <summary>
        ''' ClosingApplication returns a Boolean for the caller to act on. CycleModules and
        ''' SelectModule return nothing.
        ''' </summary>
        Function ClosingApplication() As Boolean
        Sub CycleModules()
        Sub SelectModule()
#End Region

#Region "Properties"
        ''' <summary>
        ''' Gets or sets the product title.
        ''' </summary>
        ''' <value>
        ''' The product title string.
        ''' </value>
        Property ProductTitle() As String

        ''' <summary>
        ''' Gets or sets the screen title.
        ''' </summary>
        ''' <value>
        ''' The screen title string.
        ''' </value>
        Property ScreenTitle() As String

        ''' <summary>
        ''' Gets or sets the screen sub title.
        ''' </summary>
        ''' <value>
        ''' The screen sub title string.
        ''' </value>
        Property ScreenSubTitle() As String

        ''' <summary>
        ''' Gets or sets the help ArticleID.
        ''' </summary>
        ''' <value>
        ''' The help Article ID string.
        ''' </value>
        Property HelpArticleID() As String

        ''' <summary>
        ''' Gets or sets the help SubArticleID.
        ''' </summary>
        ''' <value>
        ''' The help Sub Article ID string.
        ''' </value>
        Property HelpSubArticleID() As String

        ''' <summary>
        ''' Together with HelpArticleID and HelpSubArticleID, this forms the same help trio that
        ''' ISPEDialog carries.
        ''' </summary>
        Property IsHelpEnabled() As Boolean
        ''' <summary>
        ''' Gets or sets the IsPinned property.
        ''' </summary>
        ''' <value>
        ''' The boolean value.
        ''' True if the host application docks to the edge of the screen.
        ''' False if the host application doesn't stick to window boarders.
        ''' </value>
        Property IsPinned() As Boolean

        Property IsMenuVisible() As Boolean
        Property IsModuleNavigationEnabled() As Boolean
#End Region

    End Interface
End Namespace
