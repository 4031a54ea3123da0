' Button combinations an SPE message dialog can offer, from a single button up to three-button
' sets.
Namespace Dialogs.SPEDialog.Classes
    Public Enum SPEMessageButtons
        OK
        Cancel
        OKCancel
        YesNo
        YesNoCancel
        RetryCancel
        SaveOK
        AbortRetryIgnore
    End Enum
End Namespace
