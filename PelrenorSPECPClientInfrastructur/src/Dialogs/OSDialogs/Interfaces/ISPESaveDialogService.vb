Namespace Dialogs.OSDialogs.Interfaces
    ''' <summary>
    ''' Adds no members of its own to ISPEBaseDialogService; the contract is inherited unchanged.
    ''' </summary>
    Public Interface ISPESaveDialogService
        Inherits ISPEBaseDialogService
    End Interface
End Namespace
