' Contract for one entry on the home screen. It covers display text, an image, the command that
' launches the entry, whether login is needed, help and about-box details, and settable active,
' selected and visible flags, with Activate, Deactivate and OpenModuleHelp as the matching
' operations.
Imports System.Windows.Input

Namespace Base.Interfaces
    Public Interface ISPEHomeModule
        ReadOnly Property DisplayName As String
        ReadOnly Property DisplayDescription As String
        ReadOnly Property Action As ICommand
        ReadOnly Property ImageName As String
        ReadOnly Property IsLoginRequired As Boolean
        ReadOnly Property ModuleHelpURL As String
        ReadOnly Property ProductTitle() As String
        ReadOnly Property ScreenTitle() As String
        ReadOnly Property ScreenSubTitle() As String
        ReadOnly Property ProductImage() As String
        ReadOnly Property WebHelpMainArticleID() As String
        ReadOnly Property WebHelpMainArticleSubID() As String
        ReadOnly Property WebHelpStartPageName() As String
        ReadOnly Property AboutBox() As Global.Pelrenor.SPECP.Client.Infrastructure.AboutBox.Interfaces.ISPEAboutBox
        ReadOnly Property HelpMenuItemText() As String
        ReadOnly Property HasModuleHelp() As Boolean
        ReadOnly Property IsHelpEnabled() As Boolean
        ''' <summary>
        ''' Unlike the read-only members above, these three flags have setters, so code outside the
        ''' module can change them.
        ''' </summary>
        Property IsActive() As Boolean
        Property IsSelected() As Boolean
        Property IsVisible() As Boolean
        Sub Activate()
        Sub Deactivate()
        Sub OpenModuleHelp()
    End Interface
End Namespace
