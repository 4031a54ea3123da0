' View-model contract that exposes an event aggregator and a logger, with hooks to subscribe to
' events and to react to activation and deactivation.
Namespace Base.Interfaces
    Public Interface ISPEItemsControlViewModel
        ReadOnly Property EventAggregator() As Microsoft.Practices.Prism.Events.IEventAggregator
        ReadOnly Property Logger() As Pelrenor.SPECP.Client.Infrastructure.Diagnostics.Interfaces.ISPELogger
        Sub OnSubscribeToEvents()
        Sub OnActivated()
        Sub OnDeactivated()
    End Interface
End Namespace
