' Switches the cursor between a wait cursor and the normal cursor.
Namespace Wrappers.Cursor
    Public Interface ISPECursorWrapper
        Sub ShowWaitCursor()
        Sub ShowNormalCursor()
    End Interface
End Namespace
