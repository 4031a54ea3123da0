' Shell-region view model that adds the home menu service and the message bar service to the base
' view-model members.
Namespace Base.Interfaces
    Public Interface ISPEShellRegionViewModel
        Inherits ISPEViewModel

        ReadOnly Property MenuService As Pelrenor.SPECP.Client.Infrastructure.Services.MenuService.Interfaces.ISPEHomeMenuService
        ReadOnly Property MessageBarService As Pelrenor.SPECP.Client.Infrastructure.MessageBar.Interfaces.ISPEMessageBarService

    End Interface
End Namespace
