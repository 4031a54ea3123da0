' Exposes file compression and decompression to COM clients through the _CompressionTransaction
' interface. Every call is forwarded unchanged to the shared FileUtilities methods, and their
' results are returned as they are. The class holds no state, so instances can be created and used
' in any order.
Imports System.Runtime.InteropServices

Namespace SPF.Utilities.FileTransactionClasses

''' <summary>
''' ClassInterfaceType.None means COM callers reach these members only through
''' _CompressionTransaction. Registered clients bind to the ProgId and Guid, so changing either
''' breaks existing callers.
''' </summary>
<ProgId("BELVATECFileTransaction.CompressionTransaction"), _
 ClassInterface(ClassInterfaceType.None), _
 Guid("54e474d1-5a54-42f2-a63c-bde073aa5bd8")> _
Public Class CompressionTransaction
    Implements _CompressionTransaction

    Public Sub CompressFile(ByVal pstrUnCompressedFileSourcePath As String, ByVal pstrCompressedFileTargetPath As String) Implements _CompressionTransaction.CompressFile
        FileUtilities.CompressFile(pstrUnCompressedFileSourcePath, pstrCompressedFileTargetPath)
    End Sub

    ''' <summary>
    ''' The extra flag is passed through to FileUtilities, which decides whether the source file is
    ''' removed afterwards. The two-argument overload leaves that choice to FileUtilities' own
    ''' overload.
    ''' </summary>
    Public Sub CompressFile(ByVal pstrUnCompressedFileSourcePath As String, _
                                   ByVal pstrCompressedFileTargetPath As String, _
                                   ByVal pblnDeleteSourceFile As Boolean) Implements _CompressionTransaction.CompressFile
        FileUtilities.CompressFile(pstrUnCompressedFileSourcePath, pstrCompressedFileTargetPath, pblnDeleteSourceFile)
    End Sub

    ''' <summary>
    ''' Returns whatever path FileUtilities reports for the compressed copy it writes into a
    ''' temporary directory.
    ''' </summary>
    Public Function CompressFileToTempDir(ByVal pstrUnCompressedFileSourcePath As String) As String Implements _CompressionTransaction.CompressFileToTempDir
        CompressFileToTempDir = FileUtilities.CompressFileToTempDir(pstrUnCompressedFileSourcePath)
    End Function

    Public Sub DeCompressFile(ByVal pstrCompressedFilePath As String, _
                                     ByVal pstrDeCompressedFilePath As String) Implements _CompressionTransaction.DeCompressFile
        FileUtilities.DeCompressFile(pstrCompressedFilePath, pstrDeCompressedFilePath)
    End Sub

    Public Sub DeCompressFile(ByVal pstrCompressedFilePath As String, _
                                     ByVal pstrDeCompressedFilePath As String, _
                                     ByVal pblnDeleteSourceFile As Boolean) Implements _CompressionTransaction.DeCompressFile
        FileUtilities.DeCompressFile(pstrCompressedFilePath, pstrDeCompressedFilePath, pblnDeleteSourceFile)
    End Sub

    Public Function DeCompressFileToTempDir(ByVal pstrCompressedFilePath As String) As String Implements _CompressionTransaction.DeCompressFileToTempDir
        DeCompressFileToTempDir = FileUtilities.DeCompressFileToTempDir(pstrCompressedFilePath)
    End Function

    Public Function IsFileCompressed(ByVal pstrFilePath As String) As Boolean Implements _CompressionTransaction.IsFileCompressed
        IsFileCompressed = FileUtilities.IsFileCompressed(pstrFilePath)
    End Function

End Class

End Namespace
