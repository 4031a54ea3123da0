' Available UI themes; explicit Integer values keep each theme's number fixed.
Namespace Services.ChangeTheme.Classes
    Public Enum SPEThemeType As Integer
        Glacier = 0
        Shadow = 1
    End Enum
End Namespace
