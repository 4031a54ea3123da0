Option Infer On
Option Strict On
Option Explicit On

Namespace Schema.Collection
    ''' <summary>
    ''' UID1To2 = 0 is the value an unset field holds.
    ''' </summary>
    Public Enum ExpandRelationDirection
        UID1To2
        UID2To1
    End Enum

    ''' <summary>
    ''' Auto = 0 is the value an unset field holds.
    ''' </summary>
    Public Enum ExpandRelationSource
        Auto
        Client
        Server
    End Enum
End Namespace
