' Selects the first or the last of several message bar items passed together.
Namespace MessageBar.Classes
    Public Enum SPEMessageBarActivate
        First
        Last
    End Enum
End Namespace
