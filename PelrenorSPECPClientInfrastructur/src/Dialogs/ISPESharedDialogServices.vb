' Groups the save, open, browse-folder and SPE dialog services behind one object, so callers can
' reach all four through a single reference.
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.OSDialogs.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.SPEDialog.Interfaces

Namespace Dialogs
    Public Interface ISPESharedDialogServices
        ReadOnly Property SaveDialog() As ISPESaveDialogService
        ReadOnly Property OpenDialog() As ISPEOpenDialogService
        ReadOnly Property BrowseFolderDialog() As ISPEBrowseFolderDialogService
        ReadOnly Property SPEDialog() As ISPEDialogService
    End Interface
End Namespace
