' Open-file dialog that adds multi-select and a FileNames array for several selections.
Namespace Dialogs.OSDialogs.Interfaces
    Public Interface ISPEOpenDialogService
        Inherits ISPEBaseDialogService
        Property AllowMultiSelect() As Boolean
        Property FileNames() As String()
    End Interface
End Namespace
