Imports System.ComponentModel.Composition
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Diagnostics.Interfaces
Imports Microsoft.Practices.Prism
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.ViewModel

Namespace Base.Classes

    ''' <summary>
    '''     Base class for view models whose views are added to an items control.
    '''     The IsActive property is used to enable and disable the view.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class SPEItemsControlViewModelBase
        Inherits NotificationObject
        Implements ISPEItemsControlViewModel, IPartImportsSatisfiedNotification, IActiveAware

#Region "Fields"

        ''' <summary>
        ''' Lazy imports: the field is Nothing before composition, and the service is created on
        ''' first access.
        ''' </summary>
        <Import(GetType(IEventAggregator))>
        Private mobjEventAggregator As Lazy(Of IEventAggregator)

        <Import(GetType(ISPELogger))>
        Private mobjLogger As Lazy(Of ISPELogger)

        ''' <summary>
        ''' Prevents OnImportsSatisfied from subscribing twice when import notifications repeat.
        ''' </summary>
        Private mblnSubscribedToEvents As Boolean
        Private mblnIsActive As Boolean

#End Region

#Region "Properties"

        ''' <summary>
        '''     Gets or sets a value indicating whether the view is active.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IsActive As Boolean Implements IActiveAware.IsActive
            Get
                ' Starts as True, set in the constructor.
                Return mblnIsActive
            End Get
            Set(value As Boolean)
                ' The equality check stops recursion. OnActivated and OnDeactivated set IsActive
                ' again, and that second assignment matches and returns here.
                If Not mblnIsActive = value Then
                    mblnIsActive = value
                    ' Subscribers see the new value before OnActivated or OnDeactivated runs.
                    RaiseEvent IsActiveChanged(Me, EventArgs.Empty)
                    If value Then
                        OnActivated()
                    Else
                        OnDeactivated()
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        '''     Access to the event aggregator.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property EventAggregator As IEventAggregator Implements ISPEItemsControlViewModel.EventAggregator
            Get
                Return mobjEventAggregator.Value
            End Get
        End Property

        ''' <summary>
        '''     Access to the logger.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Logger As ISPELogger Implements ISPEItemsControlViewModel.Logger
            Get
                Return mobjLogger.Value
            End Get
        End Property

#End Region

#Region "Events"

        ''' <summary>
        '''     Raised when the value of <see cref="IsActive" /> has changed.
        ''' </summary>
        ''' <remarks></remarks>
        Public Event IsActiveChanged As EventHandler Implements IActiveAware.IsActiveChanged

#End Region

#Region "Methods"

        ''' <summary>
        '''     Initializes a new instance of the <see cref="SPEItemsControlViewModelBase" /> class.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            mblnSubscribedToEvents = False
            ' Views start active, so the first IsActive = True raises no event and does not call
            ' OnActivated.
            mblnIsActive = True
        End Sub

        ''' <summary>
        '''     Called when all the imports have been satisfied for this part.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnImportsSatisfied()
            ' The guard only works if overrides of OnSubscribeToEvents call MyBase, which sets the
            ' flag.
            If Not mblnSubscribedToEvents Then
                OnSubscribeToEvents()
            End If
        End Sub

        ''' <summary>
        '''     Implements the <see cref="IPartImportsSatisfiedNotification.OnImportsSatisfied"/> to this class.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub IPartImportsSatisfiedNotification_OnImportsSatisfied() _
            Implements IPartImportsSatisfiedNotification.OnImportsSatisfied
            OnImportsSatisfied()
        End Sub

        ''' <summary>
        '''     Called when all the configured imports of this object are set. Do not call this method directly.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnSubscribeToEvents()
            ' Overrides must call MyBase.OnSubscribeToEvents, or later import notifications
            ' subscribe again.
            mblnSubscribedToEvents = True
        End Sub

        ''' <summary>
        '''     Implements the <see cref="ISPEItemsControlViewModel.OnSubscribeToEvents"/> to this class.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ISPEItemsControlViewModel_OnSubscribeToEvents() _
            Implements ISPEItemsControlViewModel.OnSubscribeToEvents
            ' Callers through the interface bypass the subscribed-flag check in
            ' OnImportsSatisfied.
            OnSubscribeToEvents()
        End Sub

        ''' <summary>
        '''     Called when the view has to been shown.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Sub OnActivated() Implements ISPEItemsControlViewModel.OnActivated
            ' Called directly on an inactive instance, this runs twice: once here and once from
            ' the IsActive setter. The second pass stops at the setter's equality check.
            IsActive = True
        End Sub

        ''' <summary>
        '''     Called when the view has been deactivated.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Sub OnDeactivated() Implements ISPEItemsControlViewModel.OnDeactivated
            IsActive = False
        End Sub

#End Region
    End Class
End Namespace
