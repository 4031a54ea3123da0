Namespace Regions
    ''' <summary>
    ''' Container for regions of the login region container.
    ''' </summary>
    Public NotInheritable Class LoginRegionContainerRegions
        ''' <summary>
        ''' Region name used for the login view.
        ''' </summary>
        Public Const Login As String = "LoginRegionContainerRegions.Login"

        ''' <summary>
        ''' Prevents instances. Only the constant is used.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
End Namespace
