' Creates a channel wrapper typed by T from SPEChannelSettings.
Namespace Wrappers.WCF
    Public Interface ISPEChannelWrapperFactory
        Function Create(Of T)(ByVal pobjChannelSettings As SPEChannelSettings) As ISPEChannelWrapper(Of T)
    End Interface
End Namespace
