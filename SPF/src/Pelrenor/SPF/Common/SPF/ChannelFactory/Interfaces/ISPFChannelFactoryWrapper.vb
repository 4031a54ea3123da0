Imports System.ServiceModel
Imports System.ServiceModel.Channels

Namespace Pelrenor.SPF.Common.SPF.ChannelFactory.Interfaces

    Public Interface ISPFChannelFactoryWrapper

        ''' <summary>
        ''' Gets a default binding based on a provided service URL
        ''' </summary>
        ''' <param name="pobjServiceURL">The uri of the service to get a default binding for</param>
        ''' <returns>The default binding for the provided service's uri</returns>
        ''' <remarks>
        ''' It is expected that the named and/or configuration settings will be read from a configuration
        ''' software when defaults are necessary (subject to change).
        ''' </remarks>
        Function GetDefaultBinding(ByVal pobjServiceURL As Uri) As Binding

        ''' <summary>
        ''' Creates a channel with customized settings
        ''' </summary>
        ''' <typeparam name="T">The type of channel to create</typeparam>
        ''' <param name="pstrURL">the url to use when communicating with the channel</param>
        ''' <param name="pstrServiceName">The instance name matching to customized settings</param>
        ''' <returns>A channel of the specified type</returns>
        Function CreateChannel(Of T As Class)(ByVal pstrURL As Uri, _
                                              ByVal pstrServiceName As String) As ISPFChannelWrapper(Of T)

        ''' <summary>
        ''' Creates a channel with customized settings
        ''' </summary>
        ''' <typeparam name="T">The type of channel to create</typeparam>
        ''' <param name="pobjServiceURL">The url to use communicating with the channel and to base binding information on</param>
        ''' <param name="pobjBinding">The binding to use communicating with the channel</param>
        ''' <returns>A channel of the specified type</returns>
        Function CreateChannel(Of T As Class)(ByVal pobjBinding As Binding, _
                                              ByVal pobjServiceURL As Uri) As ISPFChannelWrapper(Of T)


        ''' <summary>
        '''  Creates a channel 
        ''' </summary>
        ''' <param name="pstrURL">the url to use when communicating with the channel</param>
        ''' <param name="pstrServiceName">The instance name matching to customized settings</param>
        ''' <param name="pobjBinding">The binding to use when communicating with the channel</param>
        ''' <returns>A channel of the specified type</returns>
        Function CreateChannel(Of T As Class)(ByVal pstrURL As Uri, _
                                              ByVal pstrServiceName As String, _
                                              ByVal pobjBinding As Binding) As ISPFChannelWrapper(Of T)

        ''' <summary>
        ''' Closes the specified factory
        ''' </summary>
        ''' <typeparam name="T">The type of the factory to close</typeparam>
        Sub CloseChannelFactory(Of T As Class)()


    End Interface
End Namespace
