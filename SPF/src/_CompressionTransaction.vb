' Declares a COM-visible, IDispatch-only interface for compressing, decompressing and checking
' files. Each overload gets its own fixed DispId from 1 to 7, so late-bound COM callers can tell
' the overloads apart by number rather than by name. The Guid and these DispIds identify the
' interface to COM, so they must stay the same for existing callers to keep working.
Imports SPF.Common
Imports System.Runtime.InteropServices

<CLSCompliant(False)> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
<Guid("cca10859-e6e7-435d-846b-0ccb5627598c")> _
Public Interface _CompressionTransaction

    <DispId(1)> _
    Sub CompressFile(ByVal pstrUnCompressedFileSourcePath As String, ByVal pstrCompressedFileTargetPath As String)
    <DispId(2)> _
    Sub CompressFile(ByVal pstrUnCompressedFileSourcePath As String, ByVal pstrCompressedFileTargetPath As String, ByVal pblnDeleteSourceFile As Boolean)
    <DispId(3)> _
    Sub DeCompressFile(ByVal pstrCompressedFilePath As String, ByVal pstrDeCompressedFilePath As String)
    <DispId(4)> _
    Sub DeCompressFile(ByVal pstrCompressedFilePath As String, ByVal pstrDeCompressedFilePath As String, ByVal pblnDeleteSourceFile As Boolean)
    <DispId(5)> _
    Function DeCompressFileToTempDir(ByVal pstrCompressedFilePath As String) As String
    <DispId(6)> _
    Function CompressFileToTempDir(ByVal pstrUnCompressedFileSourcePath As String) As String
    <DispId(7)> _
    Function IsFileCompressed(ByVal pstrFilePath As String) As Boolean

End Interface
