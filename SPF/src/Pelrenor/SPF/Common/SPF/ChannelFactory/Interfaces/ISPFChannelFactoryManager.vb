Imports System.ServiceModel

Namespace Pelrenor.SPF.Common.SPF.ChannelFactory.Interfaces

    Public Interface ISPFChannelFactoryManager

        ''' <summary>
        ''' Returns the channel for contract type T, built from the given binding and service
        ''' address, inside a wrapper rather than as a bare proxy.
        ''' </summary>
        Function CreateChannel(Of T As Class)(ByVal pobjBinding As ServiceModel.Channels.Binding, ByVal pobjServiceURL As Uri) As ISPFChannelWrapper(Of T)

        Sub CloseChannelFactory(Of T As Class)()

    End Interface

End Namespace
