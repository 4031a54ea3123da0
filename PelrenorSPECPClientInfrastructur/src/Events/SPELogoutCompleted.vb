Namespace Events

	''' <summary>
	''' This event will be raise when logout is completed
	''' </summary>
	Public Class SPELogoutCompleted
		Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of SPELogoutCompleted)

	End Class

End Namespace
