' Looks up message text in the client resource table first and the server table second, and
' records in shared state which source answered. ResourceType reflects only the most recent
' GetString call, so read it right after that call. The value is process-wide and is not tied to
' any caller.
Namespace SPF.Common.Resources
    Public Class SPFResources
        Public Enum eResourceTypes
            SERVER
            CLIENT
            FILESERVICE
        End Enum

        ''' <summary>
        ''' Holds SERVER, the enum's zero value, until GetString has run once.
        ''' </summary>
        Private Shared mResourceType As eResourceTypes

        Public Shared ReadOnly Property GetString(ByVal pintClientKey As Integer, ByVal pintServerKey As Integer) As String
            Get
                '  Find Client message and return if found else find server message and return it, empty string ("") if key not found

                Dim lstrMessage As String

                lstrMessage = SPF.Client.Resources.SPFResources.GetString(pintClientKey)
                If lstrMessage <> "" Then
                    mResourceType = eResourceTypes.CLIENT
                Else
                    lstrMessage = SPF.Server.Resources.SPFResources.GetString(pintServerKey)
                    If lstrMessage <> "" Then
                        mResourceType = eResourceTypes.SERVER
                    Else
                        ' FILESERVICE is recorded whenever neither table yields text, even though
                        ' no file-service lookup is made.
                        mResourceType = eResourceTypes.FILESERVICE
                    End If
                End If

                Return lstrMessage
            End Get
        End Property

        Public Shared ReadOnly Property ResourceType() As eResourceTypes
            Get
                Return mResourceType
            End Get
        End Property
    End Class
End Namespace
