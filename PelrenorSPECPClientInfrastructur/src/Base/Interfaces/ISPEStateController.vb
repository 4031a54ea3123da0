Imports Pelrenor.SPECP.Client.Infrastructure.Base.Classes

Namespace Base.Interfaces

    ''' <summary>
    '''     Base interface for a state controller.
    ''' </summary>
    ''' <tparam name="T"></tparam>
    ''' <remarks></remarks>
    Public Interface ISPEStateController(Of T)

        ''' <summary>
        ''' Gets the current state.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property CurrentState As T

        ''' <summary>
        '''     Request a state change.
        ''' </summary>
        ''' <param name="pobjState">The state that is requested.</param>
        ''' <remarks></remarks>
        Overloads Sub RequestStateChange(pobjState As T)

        ''' <summary>
        '''     Request a state change.
        ''' </summary>
        ''' <param name="pobjState">The state that is requested.</param>
        ''' <param name="pobjArgs">Additional arguments.</param>
        ''' <remarks></remarks>
        Overloads Sub RequestStateChange(pobjState As T, pobjArgs As SPERequestStateChangeArgs)

        ''' <summary>
        '''     Checks if the requested state change can be executed.
        ''' </summary>
        ''' <param name="pobjState">The state that is requested.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function CanChangeState(pobjState As T) As Boolean

        ''' <summary>
        '''     Handles the state change. This can only be called internally!
        ''' </summary>
        ''' <param name="pobjAction">An action to be called when the module has been activated.</param>
        ''' <param name="pstrModuleName">The state that is requested.</param>
        ''' <remarks>Guaranteed not to be null.</remarks>
        Sub HandleSwitchModule(pstrModuleName As String, pobjAction As Action)

        ''' <summary>
        '''     Requests an other module to be displayed.
        ''' </summary>
        ''' <param name="pstrModuleName">The state that is requested.</param>
        ''' <param name="pobjAction">An action to be called when the module has been activated.</param>
        ''' <remarks></remarks>
        Sub RequestSwitchModule(pstrModuleName As String, pobjAction As Action)

        ''' <summary>
        '''     Requests switching to Desktop Client
        ''' </summary>
        ''' <remarks></remarks>
        Sub RequestSwitchToDesktopClientModule()
    End Interface
End Namespace
