' Names the shell's regions as string constants, and the private constructor keeps the class from
' being instantiated.
Namespace Regions
    ''' <summary>
    ''' Container for regions of the shell.
    ''' </summary>
    Public NotInheritable Class ShellRegions
        Public Const MainRegion As String = "ShellRegions.MainRegion"
        Public Const FooterControlRegion As String = "ShellRegions.FooterControlRegion"
        Public Const HeaderControlRegion As String = "ShellRegions.HeaderControlRegion"

        Private Sub New()
        End Sub
    End Class
End Namespace
