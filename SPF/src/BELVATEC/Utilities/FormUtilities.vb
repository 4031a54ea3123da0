' Wraps the Win32 LockWindowUpdate call so that redrawing of a form can be suspended and resumed.
' It also exposes a declaration of GDI32's BitBlt.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace SPF.Utilities

Public Class FormUtilities

    Private Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As IntPtr) As IntPtr

    Public Declare Auto Function BitBlt Lib "GDI32.DLL" (ByVal hdcDest As IntPtr, _
                        ByVal nXDest As Integer, _
                        ByVal nYDest As Integer, _
                        ByVal nWidth As Integer, _
                        ByVal nHeight As Integer, _
                        ByVal hdcSrc As IntPtr, _
                        ByVal nXSrc As Integer, _
                        ByVal nYSrc As Integer, _
                        ByVal dwRop As Integer) As Boolean

    ''' <summary>
    ''' Passing True locks drawing on the form's window. Passing False sends IntPtr.Zero, which
    ''' unlocks whichever window is locked. Only a missing library or entry point is swallowed, so
    ''' any other failure still reaches the caller.
    ''' </summary>
    Public Shared Sub LockWindowUpdate(ByVal pobjWindow As Form, ByVal pblnLock As Boolean)

        ' Where the platform has no user32 (Mono), the window simply repaints as it changes.
        Try
            If pblnLock Then
                LockWindowUpdate(pobjWindow.Handle)
            Else
                LockWindowUpdate(IntPtr.Zero)
            End If
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
        End Try

    End Sub

End Class
End Namespace
