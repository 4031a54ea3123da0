Namespace Pelrenor.SPF.Common.SPF.ChannelFactory.Interfaces

    ''' <summary>
    ''' A WCF channel that is closed, or aborted when faulted, on Dispose.
    ''' </summary>
    Public Interface ISPFChannelWrapper(Of T As Class)
        Inherits IDisposable

        ReadOnly Property Channel As T

    End Interface

End Namespace
