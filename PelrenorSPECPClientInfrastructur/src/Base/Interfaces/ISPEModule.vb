' Combines Prism's IModule with ISPEHomeModule, so one object is both a loadable module and a
' home-screen entry, and adds SelectModule plus its own event aggregator and logger.
Imports Pelrenor.SPECP.Client.Infrastructure.Diagnostics.Interfaces
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Modularity

Namespace Base.Interfaces
    Public Interface ISPEModule
        Inherits IModule, ISPEHomeModule

        ' Home-module members that SPEModuleBase implements through both interfaces.
        Shadows ReadOnly Property ModuleHelpURL As String
        Shadows ReadOnly Property ProductTitle() As String
        Shadows ReadOnly Property ScreenTitle() As String
        Shadows ReadOnly Property ScreenSubTitle() As String
        Shadows ReadOnly Property WebHelpMainArticleID() As String
        Shadows ReadOnly Property WebHelpMainArticleSubID() As String
        Shadows ReadOnly Property WebHelpStartPageName() As String
        Shadows ReadOnly Property AboutBox() As Global.Pelrenor.SPECP.Client.Infrastructure.AboutBox.Interfaces.ISPEAboutBox

        Sub SelectModule()

#Region " Properties "

        ReadOnly Property EventAggregator() As IEventAggregator
        ReadOnly Property Logger() As ISPELogger

#End Region 'Properties

    End Interface
End Namespace
