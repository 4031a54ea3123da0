Imports System.Diagnostics.CodeAnalysis

Namespace Events

	''' <summary>
	''' Fired whenever user changes new dashboard pin value
	''' </summary>
	<SuppressMessage("Microsoft.Design", "CA1034:NestedTypesShouldNotBeVisible")>
	Public Class SPEDashBoardPinChanged
		Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of SPEDashBoardPinChanged)
		Public Sub New()
			' The event instance is also the payload. A plain new instance asks for preferences to
			' load, with PinSideBarMenu False.
			LoadUserPreferences = True
		End Sub
		Property PinSideBarMenu As Boolean
		Property LoadUserPreferences As Boolean
	End Class

End Namespace
