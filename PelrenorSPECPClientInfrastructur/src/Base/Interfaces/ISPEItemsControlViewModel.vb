Imports Pelrenor.SPECP.Client.Infrastructure.Base.Classes
Imports Pelrenor.SPECP.Client.Infrastructure.Diagnostics.Interfaces
Imports Microsoft.Practices.Prism.Events

Namespace Base.Interfaces

    ''' <summary>
    '''     Base class for each component, which generates or generate an UserInterface that is added to an item controls.
    ''' <para></para>
    ''' <para>
    '''     As ItemControls are used to hold multiple views, this class inherits from <see cref="IActiveAware" />. The
    '''     IsActive property is used to enable an disable the view if it is part of an ItemControl.
    ''' </para>
    '''     <para></para>
    ''' <para>The specified <see cref="NotificationObject" /> implements INotifyPropertyChanged to simplify the code for a view model.</para>
    '''     <para></para>
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface ISPEItemsControlViewModel

        ''' <summary>
        '''     Access to the event aggregator.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property EventAggregator As IEventAggregator

        ''' <summary>
        '''     Access to the logger.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property Logger As ISPELogger

        ''' <summary>
        '''     Called when all the configured imports of this object are set.
        ''' </summary>
        ''' <remarks></remarks>
        Sub OnSubscribeToEvents()

        ''' <summary>
        '''     Called when the view has to been shown.
        ''' </summary>
        ''' <remarks></remarks>
        Sub OnActivated()

        ''' <summary>
        '''     Called when the view has been deactivated.
        ''' </summary>
        ''' <remarks></remarks>
        Sub OnDeactivated()
    End Interface
End Namespace
