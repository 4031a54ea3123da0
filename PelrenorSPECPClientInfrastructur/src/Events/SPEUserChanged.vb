Namespace Events

	''' <summary>
	''' This event is raised when current user is changed
	''' </summary>
	Public Class SPEUserChanged
		Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of SPEUserChanged)

	End Class

End Namespace
