' Shortcut that adds a CascadeGroup value to the base fields.
Namespace SPF.Common.Shortcut

    Public Class SPFRelShortcut
        Inherits SPFBaseShortcut

#Region "properties..."

        Public Property CascadeGroup() As String

#End Region

    End Class

End Namespace
