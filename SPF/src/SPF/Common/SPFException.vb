Imports SPF.Common.Resources

Namespace SPF.Common
    ''' <summary>
    ''' When a client or server message was found, the constructor never finishes and throws that
    ''' side's exception instead.
    ''' </summary>
    Public Class SPFException
        Inherits System.ApplicationException

        Private Shared mobjException As Exception
        ''' <summary>
        ''' One lock for all instances, so the message lookup and the ResourceType read stay a pair.
        ''' Without it, another thread's lookup could change ResourceType in between.
        ''' </summary>
        Private Shared ReadOnly mobjResourceLock As New Object()

        Public Sub New(ByVal pintClientNumber As Integer, ByVal pintServerNumber As Integer)
            Me.New(pintClientNumber, pintServerNumber, Nothing, Nothing)
        End Sub

        Public Sub New(ByVal pintClientNumber As Integer, ByVal pintServerNumber As Integer, ByVal pstrParameters() As String)
            Me.New(pintClientNumber, pintServerNumber, pstrParameters, Nothing)
        End Sub

        Public Sub New(ByVal pintClientNumber As Integer, ByVal pintServerNumber As Integer, ByVal pobjInnerException As Exception)
            ' This overload passes no message parameters.
            Me.New(pintClientNumber, pintServerNumber, Nothing, pobjInnerException)
        End Sub

        ''' <summary>
        ''' When neither side is reported, construction finishes and the caller throws this object
        ''' itself, which carries the default message.
        ''' </summary>
        Public Sub New(ByVal pintClientNumber As Integer, ByVal pintServerNumber As Integer, ByVal pstrParameters() As String, ByRef pobjInnerException As Exception)
            ' This lookup must come first, because it sets the ResourceType checked below.
            Dim lstrMessage As String
            Dim leResourceType As SPFResources.eResourceTypes
            SyncLock mobjResourceLock
                lstrMessage = SPFResources.GetString(pintClientNumber, pintServerNumber)
                leResourceType = SPFResources.ResourceType
            End SyncLock

            If leResourceType = SPFResources.eResourceTypes.CLIENT Then
                ' The client exception looks up its own text from the client table, so lstrMessage
                ' is not used on this branch.
                Throw New SPF.Client.SPFException(pintClientNumber, pstrParameters, pobjInnerException)
            ElseIf leResourceType = SPFResources.eResourceTypes.SERVER Then
                ' The server exception receives the text that was already looked up, under the
                ' server number.
                Throw New SPF.Server.SPFException(pintServerNumber, lstrMessage, pstrParameters, pobjInnerException)
            End If
        End Sub
    End Class

End Namespace
