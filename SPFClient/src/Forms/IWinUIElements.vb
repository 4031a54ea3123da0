' Exposes read-only foreground and background colours so UI code can query an element's colour
' scheme.
Option Infer On
Option Strict On
Option Explicit On


Imports System.Drawing

Namespace Forms
    Public Interface IWinUIElements

        ReadOnly Property ForeColor() As Color
        ReadOnly Property BackColor() As Color

    End Interface
End Namespace
