' Exposes file downloads to COM clients through _DownloadTransaction, passing the URL, destination
' path and keep-compressed flag to FileUtilities.DownloadFile.
Imports System.Runtime.InteropServices

Namespace SPF.Utilities.FileTransactionClasses

<ProgId("BELVATECFileTransaction.DownloadTransaction"), _
ClassInterface(ClassInterfaceType.None), _
Guid("54e474d1-5a54-42f2-a63c-bde073aa5bd7")> _
Public Class DownloadTransaction
    Implements _DownloadTransaction

    Public Sub DownloadFile(ByVal pstrFileDownloadURL As String, ByVal pstrDownloadPath As String) Implements _DownloadTransaction.DownloadFile
        ' The two-argument form passes False, so the download behaves as if the caller asked not
        ' to keep the file compressed.
        FileUtilities.DownloadFile(pstrFileDownloadURL, pstrDownloadPath, False)
    End Sub

    Public Sub DownloadFile(ByVal pstrFileDownloadURL As String, ByVal pstrDownloadPath As String, ByVal pblnKeepFileCompressed As Boolean) Implements _DownloadTransaction.DownloadFile
        FileUtilities.DownloadFile(pstrFileDownloadURL, pstrDownloadPath, pblnKeepFileCompressed)
    End Sub

End Class

End Namespace
