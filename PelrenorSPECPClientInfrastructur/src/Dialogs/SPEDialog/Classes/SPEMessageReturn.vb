' Results an SPE message dialog returns, one for each distinct button that SPEMessageButtons can
' show.
Namespace Dialogs.SPEDialog.Classes
    Public Enum SPEMessageReturn
        OK
        Cancel
        Yes
        No
        Retry
        Abort
        Ignore
        Save
    End Enum
End Namespace
