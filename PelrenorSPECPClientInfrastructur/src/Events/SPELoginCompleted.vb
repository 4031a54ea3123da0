Namespace Events

	''' <summary>
	''' This event will be raise when login is completed
	''' </summary>
	Public Class SPELoginCompleted
		Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of SPELoginCompleted)

        ''' <summary>
        ''' gets or sets the session ID
        ''' </summary>
        ''' <value>Session ID.</value>
        Public Property SessionID As String

        ''' <summary>
        ''' Gets or sets the user name.
        ''' </summary>
        Public Property Username As String

    End Class

End Namespace
