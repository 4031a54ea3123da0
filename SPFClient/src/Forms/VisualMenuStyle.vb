' Selects IDE-styled or plain menu appearance, stored as 0 or 1.
Option Infer On
Option Strict On
Option Explicit On


Namespace Forms
    Public Enum VisualMenuStyle
        IDE = 0
        Plain = 1
    End Enum
End Namespace
