' Message bar severities; Error is bracketed because it is a Visual Basic keyword.
Namespace MessageBar.Enums
    Public Enum SPEMessageBarType
        [Error]
        Warning
        Information
        Success
    End Enum
End Namespace
