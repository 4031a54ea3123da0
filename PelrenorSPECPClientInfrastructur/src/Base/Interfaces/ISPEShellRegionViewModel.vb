Imports Pelrenor.SPECP.Client.Infrastructure.Services.MenuService.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.MessageBar.Interfaces


Namespace Base.Interfaces

    ''' <summary>
    ''' Contract for view models that are visualized in dedicated shell regions
    ''' </summary>
    Public Interface ISPEShellRegionViewModel
        Inherits ISPEViewModel

        ''' <summary>
        ''' Gets the menu service.
        ''' </summary>
        ''' <value>
        ''' The menu service.
        ''' </value>
        ''' <remarks></remarks>
        ReadOnly Property MenuService As ISPEHomeMenuService

        ''' <summary>
        ''' Gets the message bar service.
        ''' </summary>
        ''' <value>
        ''' The message bar service.
        ''' </value>
        ''' <remarks></remarks>
        ReadOnly Property MessageBarService As ISPEMessageBarService
    End Interface
End Namespace
