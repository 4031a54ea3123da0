Namespace Dialogs.OSDialogs.Interfaces
    ''' <summary>
    ''' Adds no members of its own; Browse leaves the chosen folder in Directory.
    ''' </summary>
    Public Interface ISPEBrowseFolderDialogService
        Inherits ISPEBaseDialogService
    End Interface
End Namespace
