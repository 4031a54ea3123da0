Imports System
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports Pelrenor.SPF.Common.SPF.ChannelFactory.Interfaces

Namespace Pelrenor.SPF.Common.SPF.ChannelFactory.Classes
    ''' <summary>
    ''' Manages a collection of channel factories based on the service URL
    ''' </summary>
    ''' <remarks>
    ''' 1. Maintains a collection of channel factories based on the service URL
    ''' 2. Merges client channel factory and client channel together to create a new channel "object" for each implementation call
    ''' 3. Subscribes to the faulted event of the client channel factory. Whenever the channel factory sends the faulted event
    '''    we immediately close it.
    ''' </remarks>
    Public Class SPFChannelFactoryManager
        Implements ISPFChannelFactoryManager, IDisposable

#Region "Class Level Fields"
        ''' <summary>
        ''' Factories are cached by endpoint URI alone. The contract type is not part of the key, so
        ''' one address holds one factory whatever T asked for it first.
        ''' </summary>
        Private ReadOnly mobjFactories As Dictionary(Of Uri, System.ServiceModel.ChannelFactory)
        ''' <summary>
        ''' GetFactory and Dispose both take this lock before reading or changing mobjFactories.
        ''' </summary>
        Private ReadOnly mobjSyncObject As Object
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new instance of the SPFChannelFactoryManager class
        ''' </summary>
        Public Sub New()
            mobjFactories = New Dictionary(Of Uri, System.ServiceModel.ChannelFactory)

            'Instantiate the sync object
            mobjSyncObject = New Object()
        End Sub
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Requests a channel factory based on the client channel type and creates a new channel (object)
        ''' </summary>
        ''' <typeparam name="T">
        ''' The client channel type based on the implemented service contract that the client will use to 
        ''' communicate with the WCF server
        ''' </typeparam>
        ''' <param name="pobjBinding">The binding object to be used in the factory creation</param>
        ''' <param name="pobjServiceURL">The URL of the WCF service that will be used as the AT address</param>
        ''' <returns>Returns an instance of SPFChannelWrapper, which has the channel that can be used to communicate with WCF server</returns>
        ''' <remarks></remarks>
        Public Function CreateChannel(Of T As Class)(ByVal pobjBinding As Binding, ByVal pobjServiceURL As Uri) As ISPFChannelWrapper(Of T) Implements ISPFChannelFactoryManager.CreateChannel
            Dim objChannel As T

            ' Both arguments are checked here as well as by callers, because this method is public
            ' on the manager and can be reached without going through the wrapper.
            If pobjBinding Is Nothing Then
                Throw New ArgumentNullException("pobjBinding")
            End If

            If pobjServiceURL Is Nothing Then
                Throw New ArgumentNullException("pobjServiceURL")
            End If

            ' For a URI that is already cached, the factory is reused and the binding passed on
            ' this call is ignored. Only the channel is new on each call.
            objChannel = GetFactory(Of T)(pobjBinding, New EndpointAddress(pobjServiceURL)).CreateChannel()

            ' The wrapper now owns the channel and closes or aborts it on Dispose or on a fault.
            Return New SPFChannelWrapper(Of T)(objChannel)
        End Function

        ''' <summary>
        ''' Closes the factory associated with the givent client channel type. This is convenience method
        ''' to provide users of this API explicitly to call when necessary to close any existing factory connection
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <remarks>
        ''' This API is an empty stub. The Dispose() method of the ChannelWrapper handles closing of the channel
        ''' connection.
        ''' </remarks>
        Public Sub CloseChannelFactory(Of T As Class)() Implements ISPFChannelFactoryManager.CloseChannelFactory

        End Sub
#End Region

#Region "Private Methods"
        ''' <summary>
        ''' Retrieves the Channel factory from the internal collection based on service URL
        ''' and if not found, adds a new Channel factory to the collection and returns the newly created factory
        ''' </summary>
        ''' <typeparam name="T">The Channel object based on the service contract</typeparam>
        ''' <param name="pobjBinding">binding object to use for creating the channel factory if not already in collection</param>
        ''' <param name="pobjEndpointAddress">
        ''' Endpoint where the service is running. This will be used also as the Dictionary key
        ''' </param>
        ''' <returns>ChannelFactory object that can be used to connect to the WCF server</returns>
        ''' <remarks></remarks>
        Private Function GetFactory(Of T As Class)(ByVal pobjBinding As Binding, ByVal pobjEndpointAddress As EndpointAddress) As System.ServiceModel.ChannelFactory(Of T)
            Dim objFactory As System.ServiceModel.ChannelFactory

            ' The lookup and the insert must sit under one lock. Otherwise two threads could both
            ' miss, and the second Dictionary.Add would throw for a duplicate key.
            SyncLock mobjSyncObject
                objFactory = Nothing

                If Not mobjFactories.TryGetValue(pobjEndpointAddress.Uri, objFactory) Then
                    'Not found, so create one and add to the collection
                    objFactory = AddFactory(Of T)(pobjBinding, pobjEndpointAddress)
                Else
                    If Not objFactory.Endpoint.Address.Uri = pobjEndpointAddress.Uri Then
                        objFactory = AddFactory(Of T)(pobjBinding, pobjEndpointAddress)
                    End If
                End If

                ' TryCast gives Nothing rather than throwing when the factory cached for this URI
                ' was built for a different contract type.
                Return TryCast(objFactory, System.ServiceModel.ChannelFactory(Of T))
            End SyncLock
        End Function

        ''' <summary>
        '''     Creates a new instance of the <see cref="T:System.ServiceModel.ChannelFactory" /> class
        ''' </summary>
        ''' <typeparam name="T">The service contract</typeparam>
        ''' <param name="pobjBinding">
        ''' The <see cref="T:System.ServiceModel.Channels.Binding" /> object that defines the communications 
        ''' </param>
        ''' <param name="pobjEndpointAddress">The address of the WCF service to which the channel will connect</param>
        ''' <returns>The <see cref="T:System.ServiceModel.ChannelFactory" /> object that was created</returns>
        ''' <remarks></remarks>
        Private Function CreateFactoryInstance(Of T)(ByVal pobjBinding As Binding, ByVal pobjEndpointAddress As EndpointAddress) As System.ServiceModel.ChannelFactory
            Dim objChannelFactory As System.ServiceModel.ChannelFactory = Nothing

            ' CreateChannel rejects Nothing for both values before reaching here, so on that path
            ' a factory is always constructed.
            If Not pobjBinding Is Nothing AndAlso Not pobjEndpointAddress Is Nothing Then
                objChannelFactory = New System.ServiceModel.ChannelFactory(Of T)(pobjBinding, pobjEndpointAddress)
            End If

            ' The handler is attached before Open, so a fault from this point on evicts the
            ' factory from the cache.
            AddHandler objChannelFactory.Faulted, AddressOf OnFactoryFaulted

            'Open the channel factory        
            objChannelFactory.Open()

            Return objChannelFactory
        End Function

        ''' <summary>
        ''' Handles the faulted event fired from the channel factory
        ''' </summary>
        ''' <param name="pobjSender"></param>
        ''' <param name="e"></param>
        ''' <remarks>
        '''     The handler accepts a <see cref="T:System.EventArgs" /> object and closes the channel factory.
        ''' </remarks>
        Private Sub OnFactoryFaulted(ByVal pobjSender As Object, ByVal e As EventArgs)
            Try
                RemoveFactory(DirectCast(pobjSender, System.ServiceModel.ChannelFactory))
            Catch objException As CommunicationException
                ' The factory has been aborted and evicted; nothing more to do in the event handler.
            End Try
        End Sub

        ''' <summary>
        ''' Creates a new factory based on the provided parameters and adds to internal collection
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="pobjBinding"></param>
        ''' <param name="pobjEndpointAddress"></param>
        ''' <returns>Returns an instance of ChannelFactory object based on the client channel contract</returns>
        ''' <remarks></remarks>
        Private Function AddFactory(Of T As Class)(ByVal pobjBinding As Binding, ByVal pobjEndpointAddress As EndpointAddress) As System.ServiceModel.ChannelFactory(Of T)
            'Create a new factory
            Dim objFactory As System.ServiceModel.ChannelFactory = CreateFactoryInstance(Of T)(pobjBinding, pobjEndpointAddress)

            'Add to the collection
            mobjFactories.Add(pobjEndpointAddress.Uri, objFactory)

            ' This cast succeeds because CreateFactoryInstance built a ChannelFactory(Of T) with
            ' the same T.
            Return TryCast(objFactory, System.ServiceModel.ChannelFactory(Of T))
        End Function

        ''' <summary>
        ''' Closes the factory and removes it from the internal collection
        ''' </summary>
        ''' <param name="pobjFactory">The channel factory to be closed</param>
        ''' <remarks></remarks>
        Private Sub RemoveFactory(ByVal pobjFactory As System.ServiceModel.ChannelFactory)
            ' Close throws on a faulted factory, so Abort is used to release it and the exception
            ' is rethrown. The Finally block still evicts the entry either way.
            Try
                pobjFactory.Close()
            Catch
                pobjFactory.Abort()
                Throw
            Finally
                'Get the endpoint address (which we use as the Dictionary key) from the factory
                Dim objEndpointAddress As Uri = pobjFactory.Endpoint.Address.Uri

                ' The key is read back from the factory itself, so it matches the URI the factory
                ' was stored under. If the entry is already gone, nothing is removed.
                SyncLock mobjSyncObject
                    If mobjFactories.ContainsKey(objEndpointAddress) Then
                        'Now remove from the collection
                        mobjFactories.Remove(objEndpointAddress)
                    End If
                End SyncLock
            End Try
        End Sub

#End Region

#Region "IDisposable Support"
        Private disposedValue As Boolean

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The flag is set even when disposing is False, so a later Dispose(True) does no
            ' cleanup.
            If Not Me.disposedValue Then
                If disposing Then
                    'Dispose managed objects

                    SyncLock mobjSyncObject
                        'Close the channel factories
                        For Each objKey As Uri In mobjFactories.Keys
                            'Get the channel factory
                            Dim objFactory As System.ServiceModel.ChannelFactory = mobjFactories.Item(objKey)

                            ' A factory that fails to close is aborted and the error is swallowed,
                            ' so the loop still closes the remaining factories.
                            Try
                                objFactory.Close()
                            Catch
                                objFactory.Abort()
                            End Try
                        Next

                        'Clear the dictionary
                        mobjFactories.Clear()
                    End SyncLock
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
End Namespace
