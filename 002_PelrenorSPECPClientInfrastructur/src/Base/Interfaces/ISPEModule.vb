Imports Pelrenor.SPECP.Client.Infrastructure.Diagnostics.Interfaces
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Modularity

Namespace Base.Interfaces
    ''' <summary>
    ''' Inherits Prism's IModule, so implementations must also provide Initialize, which Prism calls
    ''' when loading the module.
    ''' </summary>
    Public Interface ISPEModule
        Inherits IModule

#Region " Properties "

        ReadOnly Property EventAggregator() As IEventAggregator
        ReadOnly Property Logger() As ISPELogger

#End Region 'Properties

    End Interface
End Namespace
