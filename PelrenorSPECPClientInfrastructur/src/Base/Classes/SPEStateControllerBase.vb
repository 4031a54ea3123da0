Imports System.ComponentModel.Composition
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Resources
Imports Pelrenor.SPECP.Client.Infrastructure.Shell.Interfaces

Namespace Base.Classes

    ''' <summary>
    ''' Base class for a state controller.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <remarks></remarks>
    Public MustInherit Class SPEStateControllerBase(Of T)
        Inherits SPEControllerBase
        Implements ISPEStateController(Of T)

        ' Note: Do not import any services in the constructor. Services will be available when OnImportsSatisfied and
        ' IPartImportsSatisfiedNotification is invoked.
        <Import(GetType(ISPEShellViewModel))>
        Private mobjSPEShellViewModel As Lazy(Of ISPEShellViewModel)

        ''' <summary>
        '''     Access to the iCv shell view Model. This can be used to open and close the side nav.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property ShellViewModel As ISPEShellViewModel
            Get
                ' Only valid after imports are satisfied. The field is Nothing during
                ' construction.
                Return mobjSPEShellViewModel.Value
            End Get
        End Property

        ''' <summary>
        ''' Gets the current state.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property CurrentState As T Implements ISPEStateController(Of T).CurrentState

        ''' <summary>
        ''' Request a state change with additional value.
        ''' </summary>
        ''' <param name="pobjState">The state that is requested.</param>
        ''' <remarks></remarks>
        Public Sub RequestStateChange(pobjState As T) Implements ISPEStateController(Of T).RequestStateChange
            ' The args passed on are Nothing, so HandleStateChange must accept missing args.
            RequestStateChange(pobjState, Nothing)
        End Sub

        ''' <summary>
        ''' Request a state change with with additional value.
        ''' </summary>
        ''' <param name="pobjState">The state that is requested.</param>
        ''' <param name="pobjArgs">Additional arguments.</param>
        ''' <remarks></remarks>
        Public Sub RequestStateChange(pobjState As T, pobjArgs As SPERequestStateChangeArgs) _
            Implements ISPEStateController(Of T).RequestStateChange
            ' A rejected request is dropped silently. Callers get no result and no exception.
            If CanChangeState(pobjState) Then
                HandleStateChange(pobjState, pobjArgs)
            End If
        End Sub

        ''' <summary>
        ''' Checks if the requested state change can be executed.
        ''' </summary>
        ''' <param name="pobjState">The state that is requested.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function CanChangeState(pobjState As T) As Boolean _
            Implements ISPEStateController(Of T).CanChangeState
            Dim blnReturnValue As Boolean = True

            ' For value-type states this is never True, so only the navigation check decides.
            If pobjState Is Nothing Then
                blnReturnValue = False
            Else
                blnReturnValue = CanPerformNavigation()
            End If

            Return blnReturnValue
        End Function

        ''' <summary>
        ''' Like a rejected state change, the switch is dropped silently when navigation is blocked.
        ''' </summary>
        Public Overridable Sub RequestSwitchModule(pstrModuleName As String,
                                                   pobjAction As Action) _
            Implements ISPEStateController(Of T).RequestSwitchModule

            If CanPerformNavigation() Then
                HandleSwitchModule(pstrModuleName, pobjAction)
            End If
        End Sub

        Public Overridable Sub RequestSwitchToDesktopClientModule() Implements ISPEStateController(Of T).RequestSwitchToDesktopClientModule
            If CanPerformNavigation() Then
                ' The target title comes from resources and must equal a home module's
                ' ProductTitle, or HandleSwitchModule throws.
                HandleSwitchModule(SPEResources.GetString(31220), Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Handles the state change.
        ''' </summary>
        ''' <param name="pobjAction">An action to be called when the module has been activated.</param>
        ''' <param name="pstrModuleName">The state that is requested.</param>
        ''' <remarks>Guaranteed not to be null.</remarks>
        Protected Overridable Sub HandleSwitchModule(pstrModuleName As String, pobjAction As Action) _
            Implements ISPEStateController(Of T).HandleSwitchModule
            ' All home modules are resolved again on every switch.
            Dim enuHomeMoudles As IEnumerable(Of ISPEHomeModule) =
                    ServiceLocator.GetAllInstances(GetType(ISPEHomeModule)).Cast(Of ISPEHomeModule)()

            If enuHomeMoudles.Any(Function(x) x.ProductTitle = pstrModuleName) Then
                ' With duplicate titles, the first module returned by the service locator is
                ' activated.
                Dim objHomeModule As ISPEHomeModule = enuHomeMoudles.First(Function(x) x.ProductTitle = pstrModuleName)
                objHomeModule.Activate()

                If pobjAction IsNot Nothing Then
                    ' The action runs only after a module was found and Activate returned. It does
                    ' not run when the switch throws.
                    pobjAction.Invoke()
                End If
            Else
                ' An unknown module name throws a plain Exception with the resource text formatted
                ' with the name.
                Throw New Exception(String.Format(SPEResources.GetString(16377), _
                                                  pstrModuleName))
            End If
        End Sub

        ''' <summary>
        ''' Handles the state change.
        ''' </summary>
        ''' <param name="pobjArgs">Additional arguments.</param>
        ''' <param name="pobjState">The state that is requested.</param>
        ''' <remarks></remarks>
        Protected MustOverride Sub HandleStateChange(pobjState As T, pobjArgs As SPERequestStateChangeArgs)
    End Class
End Namespace
