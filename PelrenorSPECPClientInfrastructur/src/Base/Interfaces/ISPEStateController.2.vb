' State-change contract over a state type T. Callers can check CanChangeState, request a change
' with or without extra arguments, and request or handle a switch to another module, passing an
' Action along.
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Classes
Imports System.Windows
Imports System.Windows.Forms

Namespace Base.Interfaces
    Public Interface ISPEStateController(Of T)
        Sub RequestStateChange(pobjState As T)
        Sub RequestStateChange(pobjState As T, pobjArgs As SPERequestStateChangeArgs)
        Function CanChangeState(pobjState As T) As Boolean
        Sub RequestSwitchModule(pstrModuleName As String, pobjAction As Action)
        Sub HandleSwitchModule(pstrModuleName As String, pobjAction As Action)
        Sub RequestSwitchToDesktopClientModule()
    End Interface
End Namespace
