Imports System.ComponentModel.Composition
Imports Pelrenor.SPECP.Client.Infrastructure.Services.Initialization.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Authenciation.Interfaces
Imports Microsoft.Practices.Prism.Events
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Services.ChangeTheme.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.ModuleHome.Controller
Imports Pelrenor.SPECP.Client.Infrastructure.Resources
Imports Pelrenor.SPECP.Client.Infrastructure.SplashScreen.Events
Imports Pelrenor.SPECP.Client.Infrastructure.Events
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs
Imports Pelrenor.SPECP.Client.Infrastructure.MessageBar.Interfaces
Imports System.Windows
Imports Microsoft.Practices.Prism.Regions

Namespace Services.Initialization.Classes
    ''' <summary>
    ''' Implementation of <see cref="ISPEApplicationInitiator">ISPEApplicationInitiator</see>.
    ''' </summary>
    <PartCreationPolicy(System.ComponentModel.Composition.CreationPolicy.Shared)> _
    <Export(GetType(ISPEApplicationInitiator))> _
    Public Class SPEApplicationInitiator
        Implements ISPEApplicationInitiator

#Region "Private Variables"

        ''' <summary>
        ''' AllowRecomposition lets MEF refill this list when the catalog changes, so Count reflects
        ''' the modules known at call time.
        ''' </summary>
        <ImportMany(GetType(ISPEHomeModule),
                     AllowRecomposition:=True)> _
        Private mobjHomeModuleCollection As List(Of ISPEHomeModule)

        ''' <summary>
        ''' AllowDefault leaves this Nothing when no authenticator is exported. Both branches below
        ''' handle that case.
        ''' </summary>
        <[Import](GetType(ISPEApplicationAuthenticator),
                  AllowDefault:=True)> _
        Private mobjApplicationAuthenticator As ISPEApplicationAuthenticator

        <[Import](GetType(ISPEStateController(Of SPEModuleHomeControllerState)))> _
        Private mobjHomeController As Lazy(Of ISPEStateController(Of SPEModuleHomeControllerState))

        <[Import](GetType(IEventAggregator))> _
        Private mobjEventAggregator As Lazy(Of IEventAggregator)

        <[Import](GetType(ISPEChangeThemeService))> _
        Private mobjChangeThemeService As Lazy(Of ISPEChangeThemeService)

        <[Import](GetType(ISPESharedDialogServices))> _
        Private mobjDialogServices As Lazy(Of ISPESharedDialogServices)

        <[Import](GetType(ISPEMessageBarService))> _
        Private mobjMessageBarService As Lazy(Of ISPEMessageBarService)

#End Region

#Region "Private Properties"

        Private ReadOnly Property HomeController() As ISPEStateController(Of SPEModuleHomeControllerState)
            Get
                ' Resolved on first use, not at composition.
                Return Me.mobjHomeController.Value
            End Get
        End Property

        Private ReadOnly Property EventAggregator() As IEventAggregator
            Get
                Return mobjEventAggregator.Value
            End Get
        End Property

        Private ReadOnly Property ChangeThemeService() As ISPEChangeThemeService
            Get
                Return mobjChangeThemeService.Value
            End Get
        End Property

        Private ReadOnly Property MessageBarService() As ISPEMessageBarService
            Get
                Return mobjMessageBarService.Value
            End Get
        End Property

#End Region

#Region "Constructor"

#End Region

#Region "ISPELoginApplicationInitiator Functions"

        ''' <summary>
        '''   Initializes the application. In the end every application
        '''   need to login at last except for some simple application.
        ''' </summary>
        ''' <param name="pstrCommandLineArgs">The list of arbitrary argument strings passed to the underlying process at application start-up.</param>
        ''' <returns>If everything initialize OK it is expected to return TRUE otherwise False</returns>
        Public Overloads Function Initialize(pstrCommandLineArgs As String()) As Boolean Implements ISPEApplicationInitiator.Initialize

            ' The result becomes False only when modules require login and PerformLogin returns
            ' True. Every other path, including a missing authenticator, returns True.
            Initialize = True

            ' Initialize the theme of the application
            Me.ChangeThemeService.InitializeTheme()

            ' Notify splash screen
            Me.EventAggregator.GetEvent(Of SPESplashScreenMessageUpdateEvent).Publish(New SPESplashScreenMessageUpdateEvent() With {.Message = SPEResources.GetString(23394, SPEResourceOption.Ellipsis)})


            ' Attempt to login
            If Me.mobjHomeModuleCollection.Count > 0 Then

                ' Login if required or skip if not
                If Me.DoAnyModulesRequireLogin() Then

                    ' Without an authenticator, only an error is shown: home is not shown and no
                    ' login event is published.
                    If Me.mobjApplicationAuthenticator IsNot Nothing Then
                        ' The arguments are passed through unchanged to the authenticator.
                        If Me.mobjApplicationAuthenticator.PerformLogin(pstrCommandLineArgs) Then
                            Initialize = False
                        End If
                    Else
                        ' Display Message that there is no login authenticator
                        Me.MessageBarService.ShowError(SPEResources.GetString(31153))
                    End If

                Else

                    ' No login required in the application so show the home screen
                    ShowHome()
                End If

            Else

                ' Login (or prompt)
                If Me.mobjApplicationAuthenticator IsNot Nothing Then
                    ' The PerformLogin result is not used on this path.
                    Me.mobjApplicationAuthenticator.PerformLogin(pstrCommandLineArgs)
                Else

                    ' Legacy Login without prompt
                    ShowHome()
                End If


            End If


        End Function

        ''' <summary>
        ''' Initializes the Module Home controller.
        ''' </summary>
        Public Sub InitializeHomeController() Implements ISPEApplicationInitiator.InitializeHomeController

            ' Initialize Module Home
            Me.HomeController.RequestStateChange(SPEModuleHomeControllerState.Initialize)


        End Sub

        ''' <summary>
        ''' Returns True if any module reports IsLoginRequired. A null or empty collection gives
        ''' False.
        ''' </summary>
        Private Function DoAnyModulesRequireLogin() As Boolean
            Dim mblnResult As Boolean = False
            If Me.mobjHomeModuleCollection IsNot Nothing Then
                For Each lobjModule As ISPEHomeModule In Me.mobjHomeModuleCollection
                    ' The flag is overwritten on each module, so the loop must stop at the first
                    ' True.
                    mblnResult = lobjModule.IsLoginRequired
                    If mblnResult Then
                        ' Stop scanning at the first module that requires login
                        Exit For
                    End If
                Next
            End If

            Return mblnResult
        End Function


        ''' <summary>
        '''   Shows the home and notifies that a login has completed for the current Windows user.
        ''' </summary>
        Private Overloads Sub ShowHome()

            ' The home controller is asked to initialize before the login event is published.
            Me.HomeController.RequestStateChange(SPEModuleHomeControllerState.Initialize)

            ' Notify a Login has occured so that all subscribers then execute the login mechanism
            Me.EventAggregator.GetEvent(Of SPELoginCompleted).Publish(New SPELoginCompleted() With {.SessionID = Guid.NewGuid().ToString(), .Username = Environment.UserName})

        End Sub


#End Region
    End Class
End Namespace
