Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports System.Diagnostics.CodeAnalysis

Namespace Events


    ''' <summary>
    ''' Fired when a new module becomes a home module
    ''' </summary>
    <SuppressMessage("Microsoft.Design", "CA1034:NestedTypesShouldNotBeVisible")>
	Public Class SPEHomeModuleChanged
		Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of SPEHomeModuleChanged)
		''' <summary>
		''' Gets or sets the current module.
		''' </summary>
		''' <value>The current module.</value>
		Public Property CurrentModule As ISPEHomeModule
	End Class
End Namespace
