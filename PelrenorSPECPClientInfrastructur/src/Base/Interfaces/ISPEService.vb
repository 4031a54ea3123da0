' Service contract that gives access to the event aggregator, the logger and the shared dialog
' services, plus a hook to subscribe to events.
Imports Pelrenor.SPECP.Client.Infrastructure.Diagnostics.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs
Imports Microsoft.Practices.Prism.Events

Namespace Base.Interfaces
    Public Interface ISPEService
        ReadOnly Property EventAggregator() As IEventAggregator
        ReadOnly Property Logger() As ISPELogger
        ReadOnly Property SharedDialogServices() As ISPESharedDialogServices
        Sub OnSubscribeToEvents()
    End Interface
End Namespace
