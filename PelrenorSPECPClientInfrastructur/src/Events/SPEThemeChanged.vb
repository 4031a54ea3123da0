Imports Pelrenor.SPECP.Client.Infrastructure.Services.ChangeTheme.Classes
Imports System.Diagnostics.CodeAnalysis

Namespace Events

    ''' <summary>
    ''' This event is raised when theme is changed
    ''' </summary>
    <SuppressMessage("Microsoft.Design", "CA1034:NestedTypesShouldNotBeVisible")>
	Public Class SPEThemeChanged
		Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of SPEThemeChanged)

        ''' <summary>
        ''' Gets or sets the theme.
        ''' </summary>
        ''' <value>The theme.</value>
		Public Property Theme As SPEThemeType

	End Class

End Namespace
