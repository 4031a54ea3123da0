Imports System.Diagnostics.CodeAnalysis

Namespace Events

    ''' <summary>
    ''' Fired Module Access has changed so that module status can be updated
    ''' </summary>
    <SuppressMessage("Microsoft.Design", "CA1034:NestedTypesShouldNotBeVisible")>
	Public Class SPEModuleAccessChanged
		Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of SPEModuleAccessChanged)
		Public Sub New()

		End Sub
		''' <summary>
		''' Not created by the constructor, so it is Nothing unless the publisher sets it.
		''' </summary>
		Public Property AccessibleModules As List(Of String)
	End Class

End Namespace
