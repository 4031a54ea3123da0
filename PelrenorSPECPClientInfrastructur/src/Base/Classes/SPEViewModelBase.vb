Imports System.ComponentModel.Composition
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Diagnostics.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs
Imports Pelrenor.SPECP.Client.Infrastructure.Help.Interfaces
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Prism.ViewModel
Imports Microsoft.Practices.ServiceLocation

Namespace Base.Classes

    ''' <summary>
    ''' Base of the view models: the services come as MEF imports, events are subscribed once the
    ''' imports are satisfied, and the navigation hooks that presenters and regions call agree to
    ''' every navigation unless a derived view model overrides them.
    ''' </summary>
    Public MustInherit Class SPEViewModelBase
        Inherits NotificationObject
        Implements ISPEViewModel, IPartImportsSatisfiedNotification, IConfirmNavigationRequest

        ''' <summary>
        ''' All imports are Lazy, so each service is resolved on the first read of its property.
        ''' Reading a property before MEF has composed the object fails, because the field is still
        ''' Nothing.
        ''' </summary>
        <Import(GetType(IEventAggregator))>
        Private mobjEventAggregator As Lazy(Of IEventAggregator)

        <Import(GetType(ISPELogger))>
        Private mobjLogger As Lazy(Of ISPELogger)

        <Import(GetType(IServiceLocator))>
        Private mobjServiceLocator As Lazy(Of IServiceLocator)

        <Import(GetType(ISPESharedDialogServices))>
        Private mobjDialogServices As Lazy(Of ISPESharedDialogServices)

        <Import(GetType(ISPEHelpService))>
        Private mobjHelpService As Lazy(Of ISPEHelpService)

        ''' <summary>
        ''' Set by the base OnSubscribeToEvents. It keeps OnImportsSatisfied from subscribing a
        ''' second time if it runs again.
        ''' </summary>
        Private mblnSubscribedToEvents As Boolean

        Public ReadOnly Property EventAggregator As IEventAggregator Implements ISPEViewModel.EventAggregator
            Get
                Return mobjEventAggregator.Value
            End Get
        End Property

        Public ReadOnly Property Logger As ISPELogger Implements ISPEViewModel.Logger
            Get
                Return mobjLogger.Value
            End Get
        End Property

        Public ReadOnly Property ServiceLocator As IServiceLocator Implements ISPEViewModel.ServiceLocator
            Get
                Return mobjServiceLocator.Value
            End Get
        End Property

        Public ReadOnly Property DialogServices As ISPESharedDialogServices Implements ISPEViewModel.DialogServices
            Get
                Return mobjDialogServices.Value
            End Get
        End Property

        Public ReadOnly Property HelpService As ISPEHelpService Implements ISPEViewModel.HelpService
            Get
                Return mobjHelpService.Value
            End Get
        End Property

        Public ReadOnly Property SubscribedToEvents As Boolean Implements ISPEViewModel.SubscribedToEvents
            Get
                Return mblnSubscribedToEvents
            End Get
        End Property

        ''' <summary>
        ''' Subscription waits for this callback because EventAggregator and the other services are
        ''' set only once MEF has satisfied the imports.
        ''' </summary>
        Protected Overridable Sub OnImportsSatisfied() Implements IPartImportsSatisfiedNotification.OnImportsSatisfied
            If Not mblnSubscribedToEvents Then
                OnSubscribeToEvents()
            End If
        End Sub

        ''' <summary>Overrides subscribe their events and call MyBase, which sets SubscribedToEvents.</summary>
        Public Overridable Sub OnSubscribeToEvents() Implements ISPEViewModel.OnSubscribeToEvents
            ' An override that skips MyBase leaves this flag False, so a later OnImportsSatisfied
            ' subscribes again.
            mblnSubscribedToEvents = True
        End Sub

        ''' <summary>
        ''' Empty, so a derived view model overrides only the navigation hooks it needs.
        ''' </summary>
        Public Overridable Sub OnNavigatedTo(navigationContext As NavigationContext) Implements INavigationAware.OnNavigatedTo
        End Sub

        ''' <summary>
        ''' Returning True lets Prism reuse this existing instance for any navigation to its view
        ''' instead of creating another.
        ''' </summary>
        Public Overridable Function IsNavigationTarget(navigationContext As NavigationContext) As Boolean Implements INavigationAware.IsNavigationTarget
            Return True
        End Function

        Public Overridable Sub OnNavigatedFrom(navigationContext As NavigationContext) Implements INavigationAware.OnNavigatedFrom
        End Sub

        ''' <summary>
        ''' Calling the callback at once with True lets every navigation away go ahead. An override
        ''' may call it later, or call it with False to cancel.
        ''' </summary>
        Public Overridable Sub ConfirmNavigationRequest(navigationContext As NavigationContext, continuationCallback As Action(Of Boolean)) Implements IConfirmNavigationRequest.ConfirmNavigationRequest
            continuationCallback(True)
        End Sub

    End Class
End Namespace
