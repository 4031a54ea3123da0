Namespace Services.ChangeTheme.Interfaces
    ''' <summary>
    ''' Allows to initialize the Theme Management and Change a theme.
    ''' </summary>
    Public Interface ISPEChangeThemeService

#Region "Properties"
        ''' <summary>
        ''' Read-only here. This interface exposes no member that takes a new theme.
        ''' </summary>
        ReadOnly Property CurrentTheme As ChangeTheme.Classes.SPEThemeType
#End Region

#Region "Methods"

        ''' <summary>
        ''' To Initialize the Management so that a Service which uses it, 
        ''' can call the ChangeThemeHandler once it's Initialized.
        ''' </summary>
        Sub InitializeTheme()

#End Region

    End Interface
End Namespace
