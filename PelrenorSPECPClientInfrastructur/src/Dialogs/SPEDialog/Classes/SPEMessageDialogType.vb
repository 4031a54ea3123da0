' Kinds of SPE message dialog: error, warning, information and exception.
Namespace Dialogs.SPEDialog.Classes
    Public Enum SPEMessageDialogType

#Region " Enumerators "
        ErrorDialog
        WarningDialog
        InfoDialog
        ExceptionDialog
#End Region 'Enumerators

    End Enum
End Namespace
