' Gathers file, directory, path, timestamp, culture and assembly-location operations behind one
' interface, so callers reach them through this contract rather than through System.IO or
' reflection types directly. Nothing here ties members together: each call stands alone and works
' on plain path strings.
Imports System.IO
Imports System.Reflection

Namespace Wrappers.FileSystem

    Public Interface ISPEFileSystemWrapper
        Function GetTempPath() As String
        Function GetFileLength(ByVal pstrFilePath As String) As Long
        Sub FileCopy(ByVal pstrSourceFilePath As String, ByVal pstrDestinationFilePath As String)
        ''' <summary>
        ''' Overload with an explicit overwrite flag; the two-argument form does not state whether
        ''' an existing destination may be replaced.
        ''' </summary>
        Sub FileCopy(ByVal pstrSourceFilePath As String, ByVal pstrDestinationFilePath As String, ByVal pblnOverwrite As Boolean)
        Function FileExists(ByVal pstrFilePath As String) As Boolean
        Function GetFileName(ByVal pstrFilePath As String) As String
        Function IsPathRooted(ByVal pstrFilePath As String) As Boolean
        Sub FileDelete(ByVal pstrFilePath As String)

        ''' <summary>
        ''' Timestamps are read and written in UTC, which keeps comparisons free of local time-zone
        ''' shifts.
        ''' </summary>
        Function GetFileCreationTimeUTC(ByVal pstrFilePath As String) As Date
        Function GetFileLastWriteTimeUTC(ByVal pstrFilePath As String) As Date
        Sub SetLastWriteTimeUtc(ByVal pstrFilePath As String, ByVal pobjDate As DateTime)

        ''' <summary>
        ''' Both return a Stream rather than file contents, so reading and writing go through the
        ''' returned object.
        ''' </summary>
        Function OpenRead(ByVal pstrFilePath As String) As Stream
        Function OpenWrite(ByVal pstrFilePath As String) As Stream

        Function DirectoryExists(ByVal pstrDirectoryPath As String) As Boolean
        Function DirectoryCreate(ByVal pstrDirectoryPath As String) As DirectoryInfo
        Sub DirectoryDelete(ByVal pstrDirectoryPath As String)
        ''' <summary>
        ''' Overload that adds a recursive flag.
        ''' </summary>
        Sub DirectoryDelete(ByVal pstrDirectoryPath As String, ByVal pblnRecursive As Boolean)

        Sub SetAttributes(ByVal pstrFilePath As String, ByVal pobjFileAttributes As FileAttributes)

        Function GetDirectoryLocation() As String
        Function CombinePath(ByVal pstrPath1 As String, ByVal pstrPath2 As String) As String
        Function GetEntryAssemblyLocation() As String
        Function GetCurrentCultureTwoLetterISOLangaugeName() As String
        Function GetAssemblyLocation(ByVal pobjAssembly As Assembly) As String
        Function GetDirectoryName(ByVal p1 As String) As String
        Function GetFullPath(ByVal pstrFilePath As String) As String
        Function GetExtension(ByVal pstrFilePath As String) As String
        Sub WriteAllText(pstrPath As String, pstrContent As String)
        Function ReadAllText(pstrPath As String) As String
        Sub AppendText(pstrPath As String, pstrContent As String)
    End Interface
End Namespace
