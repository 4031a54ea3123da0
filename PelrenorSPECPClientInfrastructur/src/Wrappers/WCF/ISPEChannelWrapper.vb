Namespace Wrappers.WCF
    ''' <summary>
    ''' A WCF channel of contract T; disposing it closes the channel.
    ''' </summary>
    Public Interface ISPEChannelWrapper(Of T)
        Inherits IDisposable
        ReadOnly Property Channel As T
    End Interface

    ''' <summary>
    ''' Where a channel connects: the endpoint configuration name and the remote address.
    ''' </summary>
    Public Class SPEChannelSettings
        Public Property EndpointConfigurationName As String
        Public Property RemoteAddress As String
    End Class
End Namespace
