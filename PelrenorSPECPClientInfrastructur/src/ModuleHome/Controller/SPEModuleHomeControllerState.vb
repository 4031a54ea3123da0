Namespace ModuleHome.Controller
    ''' <summary>
    ''' Values are implicit from zero: Initialize = 0, Reload = 1, Change = 2.
    ''' </summary>
    Public Enum SPEModuleHomeControllerState
        ' Lists the possible states of the ModuleHomeController
        Initialize
        Reload
        Change
    End Enum
End Namespace
