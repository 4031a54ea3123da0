Imports Pelrenor.SPECP.Client.Infrastructure.Diagnostics.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs
Imports Pelrenor.SPECP.Client.Infrastructure.Help.Interfaces
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.ServiceLocation
Imports System.ComponentModel

Namespace Base.Interfaces
    ''' <summary>
    ''' Defines an extention of the INotifyPropertyChanged interface
    ''' </summary>
    Public Interface ISPEViewModel
        Inherits INotifyPropertyChanged

#Region "Properties"

        ReadOnly Property EventAggregator() As IEventAggregator
        ReadOnly Property Logger() As ISPELogger
        ''' <summary>
        ''' The Microsoft.Practices.ServiceLocation IServiceLocator, so a view model can resolve
        ''' further services itself.
        ''' </summary>
        ReadOnly Property ServiceLocator() As IServiceLocator
        ReadOnly Property DialogServices() As ISPESharedDialogServices
        ''' <summary>
        ''' Read-only here. Callers can check it before calling OnSubscribeToEvents, but only the
        ''' implementation can set it.
        ''' </summary>
        ReadOnly Property SubscribedToEvents As Boolean
        ReadOnly Property HelpService() As ISPEHelpService

#End Region 'Properties

#Region " Methods "

        ''' <summary>
        ''' When a ViewModel comes to life, it will subscribe to events
        ''' and register for INotifyDataErrorInfo
        ''' </summary>

        Sub OnSubscribeToEvents()

#End Region 'Methods

    End Interface
End Namespace
