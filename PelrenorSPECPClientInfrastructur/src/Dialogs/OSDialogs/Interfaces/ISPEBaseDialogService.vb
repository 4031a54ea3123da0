' Common file-dialog contract: directory, file name, default extension and filter properties, and
' Browse, which returns a Windows Forms DialogResult.
Imports System.Windows.Forms

Namespace Dialogs.OSDialogs.Interfaces
    Public Interface ISPEBaseDialogService
        Function Browse() As DialogResult
        Property Directory() As String
        Property FileName() As String
        Property DefaultExt() As String
        Property Filter() As String
    End Interface
End Namespace
