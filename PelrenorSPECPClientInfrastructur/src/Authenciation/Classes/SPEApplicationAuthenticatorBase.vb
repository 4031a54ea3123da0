Imports System.ComponentModel.Composition
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs
Imports Pelrenor.SPECP.Client.Infrastructure.Diagnostics.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.ModuleHome.Controller
Imports Pelrenor.SPECP.Client.Infrastructure.Resources
Imports Pelrenor.SPECP.Client.Infrastructure.Services.AuthenticationService.Interfaces
Imports Microsoft.Practices.Prism.Events

Namespace Authenciation.Classes

    ''' <summary>
    '''     Base class for application authenticators.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class SPEApplicationAuthenticatorBase
        Implements IPartImportsSatisfiedNotification

#Region "Fields"

        ' Note: Do not import any services in the constructor. Services will be available when OnImportsSatisfied and
        ' IPartImportsSatisfiedNotification is invoked.
        <Import(GetType(ISPEStateController(Of SPEModuleHomeControllerState)))>
        Private mobjHomeController As Lazy(Of ISPEStateController(Of SPEModuleHomeControllerState))

        ''' <summary>
        ''' Imports are Lazy, so each service is created on first use of its property, not at
        ''' composition.
        ''' </summary>
        <Import(GetType(ISPELogger))>
        Private mobjLogger As Lazy(Of ISPELogger)

        ''' <summary>
        ''' Before composition sets this field it is Nothing, and the EventAggregator property
        ''' throws.
        ''' </summary>
        <Import(GetType(IEventAggregator))>
        Private mobjEventAggregator As Lazy(Of IEventAggregator)

#End Region

#Region "Properties"

        ''' <summary>
        '''     Access to the home controller.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property HomeController As ISPEStateController(Of SPEModuleHomeControllerState)
            Get
                ' Only valid after imports are satisfied. Calling this from the constructor
                ' dereferences a field that is still Nothing.
                Return mobjHomeController.Value
            End Get
        End Property

        ''' <summary>
        '''     Access to the logger.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property Logger As ISPELogger
            Get
                Return mobjLogger.Value
            End Get
        End Property

        ''' <summary>
        '''     Access to the event aggregator.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property EventAggregator As IEventAggregator
            Get
                Return mobjEventAggregator.Value
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        '''     Called when all the configured imports of this object are set. Do not call this method directly.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnSubscribeToEvents()
            ' Do nothing
            ' Purpose avoid exceptions for subsribers which implement IPartImportsSatisfiedNotification
        End Sub

#End Region

        ''' <summary>
        ''' Called when all the imports have been satisfied for this part.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub IPartImportsSatisfiedNotification_OnImportsSatisfied() _
            Implements IPartImportsSatisfiedNotification.OnImportsSatisfied
            ' This is the single entry point for derived classes to subscribe to events, because
            ' the imported services exist from here on.
            OnSubscribeToEvents()
        End Sub
    End Class
End Namespace
