Imports System.ComponentModel

Namespace MessageBar.Classes

    ''' <summary>
    ''' Specifies which message should be activated from MessageBar
    ''' </summary>
    Public Enum SPEMessageBarActivate
        ''' <summary>
        ''' First message should be activated
        ''' </summary>
        <Description("First message should be activated")>
        First
        ''' <summary>
        ''' Last message should be activated
        ''' </summary>
        <Description("Last message should be activated")>
        Last
    End Enum
End Namespace
