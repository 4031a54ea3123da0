Imports System
Imports System.ServiceModel
Imports Pelrenor.SPF.Common.SPF.ChannelFactory.Interfaces

Namespace Pelrenor.SPF.Common.SPF.ChannelFactory.Classes
    ''' <summary>
    ''' The channelwrapper class takes ownership of the channel connection and provides consumers with
    ''' the ability to ensure the channel is correctly closed and disposed after use. Follows the classic disposal pattern.
    ''' </summary>
    ''' <typeparam name="T">
    ''' The service contract type defining the features and operations the service implementation should expose
    ''' </typeparam>
    Public Class SPFChannelWrapper(Of T As Class)
        Implements ISPFChannelWrapper(Of T)

#Region "Fields"

        ''' <summary>
        ''' Cleanup sets this to Nothing. Nothing means the channel has already been closed or
        ''' aborted.
        ''' </summary>
        Private mobjChannel As T
        ''' <summary>
        ''' Dispose and the Faulted handler can run on different threads. This lock makes sure only
        ''' one of them closes the channel.
        ''' </summary>
        Private ReadOnly mobjCleanupSync As Object

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Creates a new instance of the SPFChannelWrapper class
        ''' </summary>
        ''' <param name="pobjChannel">The channel object associated with the service contract to which this wrapper will be attached</param>
        ''' <remarks></remarks>
        ''' <exception cref="ArgumentNullException">Thrown if a valid reference to the channel is not provided</exception>    
        Friend Sub New(ByVal pobjChannel As T)
            'Init the cleanup sync object
            mobjCleanupSync = New Object()

            ' The check runs before the handler is hooked. The cast below also requires the object
            ' to implement IClientChannel, which proxies from ChannelFactory(Of T).CreateChannel
            ' do. Any other object throws InvalidCastException.
            If pobjChannel Is Nothing Then Throw New ArgumentNullException("pobjChannel")

            'Save the channel
            mobjChannel = pobjChannel

            'Hook the faulted event from the pobjChannel
            AddHandler DirectCast(DirectCast(pobjChannel, IClientChannel), IClientChannel).Faulted, AddressOf OnChannelFaulted
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the service contract channel instance of this wrapper
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>
        ''' This "Channel" object will be used to call methods on the connected WCF service contract.
        ''' </remarks>
        Public ReadOnly Property Channel As T Implements ISPFChannelWrapper(Of T).Channel
            Get
                ' This returns Nothing after Dispose or after a fault has triggered Cleanup.
                Return mobjChannel
            End Get
        End Property

#End Region

#Region "Event Handlers"
        ''' <summary>
        ''' Handler for channel faulted event
        ''' </summary>
        ''' <param name="sender">Channel being faulted</param>
        ''' <param name="e">Arguments for the event</param>
        ''' <remarks>This handler is used to close and cleanup faulted channel connection</remarks>
        Private Sub OnChannelFaulted(ByVal sender As Object, ByVal e As EventArgs)
            ' When this handler runs, the channel's state is Faulted, so Cleanup takes the Abort
            ' branch.
            Cleanup()
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' Closes the attached connection to the WCF service
        ''' </summary>
        ''' <remarks>
        ''' The method is called from 2 possible scenarios:
        ''' 1. Dispose method of the channel wrapper
        ''' 2. Faulted event handler. Usually, must unhandled WCF exceptions will cause the client 
        '''    channel to move to a faulted state
        ''' </remarks>
        Private Sub Cleanup()
            SyncLock mobjCleanupSync
                ' A second call finds Nothing and returns, so Cleanup runs its body at most once.
                If Not mobjChannel Is Nothing Then
                    'Detach handlers from Events
                    RemoveHandler DirectCast(DirectCast(mobjChannel, IClientChannel), IClientChannel).Faulted, AddressOf OnChannelFaulted

                    'Access the client channel and if not in fault mode, close it             
                    If Not DirectCast(mobjChannel, IClientChannel).State = CommunicationState.Faulted Then
                        ' Close throws on a faulted channel, which is why that state is aborted
                        ' instead.
                        Try
                            DirectCast(DirectCast(mobjChannel, IClientChannel), ICommunicationObject).Close()
                        Catch ex As CommunicationException
                            DirectCast(mobjChannel, IClientChannel).Abort()
                        Catch ex As TimeoutException
                            DirectCast(mobjChannel, IClientChannel).Abort()
                        End Try
                    Else
                        DirectCast(mobjChannel, IClientChannel).Abort()
                    End If

                    'Dispose the Channel
                    DirectCast(mobjChannel, IDisposable).Dispose()
                    ' The field is cleared inside the lock, so a concurrent or later call skips
                    ' cleanup.
                    mobjChannel = Nothing
                End If
            End SyncLock
        End Sub

#End Region

#Region "IDisposable Support"
        Private disposedValue As Boolean

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' Only the disposing path touches the channel.
                    Cleanup()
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
