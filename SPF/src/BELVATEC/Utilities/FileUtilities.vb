Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography
Imports System.Net
Imports System.Configuration
Imports SPF.Common
Imports SPF.Diagnostics

Namespace SPF.Utilities
Public Class FileUtilities

    Const HEADER_START As String = "#HEADER_START#"
    Const HEADER_END As String = "#HEADER_END#"
    Const BUFFER_LENGTH As Integer = 409600
    Const CRC_HK As String = "1"
    Const ORIG_SIZE_HK As String = "2"

#Region " file packing routines "

    ''' <summary>
    ''' Routine that takes a URL, pulls back the file and packs the file into a string
    ''' </summary>
    ''' <param name="pobjFileURL">The URL to the location of the file to pull back</param>
    ''' <returns>String containing packed file</returns>
    ''' <remarks></remarks>
    Public Shared Function PackFileToString(ByVal pobjFileURL As Uri) As String

        Dim lstrTempFileSavePath As String

        ' download the file from the URL provided
        ' to the running servers temp directory
        lstrTempFileSavePath = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString & ".tmp")
        FileUtilities.DownloadFile(pobjFileURL.AbsoluteUri, lstrTempFileSavePath, True)

        ' once we have downloaded the file
        ' push the file on to the PackFileToString
        ' function
        Return PackFileToString(New FileInfo(lstrTempFileSavePath), True)

    End Function

    ''' <summary>
    ''' Routine that packs a file into a string containing the complete file
    ''' </summary>
    ''' <param name="pobjFilePath">IO.FileInfo object containing the file to pack</param>
    ''' <returns>String containing packed file</returns>
    ''' <remarks>The input file will NOT be removed</remarks>
    Public Shared Function PackFileToString(ByVal pobjFilePath As FileInfo) As String
        Return PackFileToString(pobjFilePath, False)
    End Function
    Public Shared Function PackFileToString(ByVal pobjFilePath As FileInfo, ByVal pblnDeleteSourceFile As Boolean) As String

        Dim lbytCompressedFileBytes() As Byte
        Dim lstrCompressedFilePath As String
        Dim lobjCompressedFileStream As IO.FileStream

        ' convert the file into a gzip compressed
        ' byte array
        lstrCompressedFilePath = CompressFileToTempDir(pobjFilePath.FullName, pblnDeleteSourceFile)

        Tracing.Info(TracingTypes.General, "Reading the file content into a Byte array")

        ' get hold of the compressed file stream
        lobjCompressedFileStream = IO.File.OpenRead(lstrCompressedFilePath)

        ' prepare a byte array that is sized to match the
        ' file stream
        ReDim lbytCompressedFileBytes((lobjCompressedFileStream.Length - 1))

        ' read the file stream into the byte array
        lobjCompressedFileStream.Read(lbytCompressedFileBytes, 0, lobjCompressedFileStream.Length)

        ' close the file stream
        lobjCompressedFileStream.Close()

        ' remove the temporary compressed file and its folder
        IO.File.Delete(lstrCompressedFilePath)
        IO.Directory.Delete(IO.Path.GetDirectoryName(lstrCompressedFilePath))

        ' return a the byte array as base64 string
        Return Convert.ToBase64String(lbytCompressedFileBytes)

    End Function

    Public Shared Sub UnPackFileFromString(ByVal pstrFileContent As String, ByVal pstrUnpackedFilePath As String)
        UnPackFileFromString(pstrFileContent, pstrUnpackedFilePath, False)
    End Sub

    ''' <summary>
    ''' Un pack a files binary array string into an actual file
    ''' </summary>
    ''' <param name="pstrFileContent">String of data that represents a compressed file</param>
    ''' <param name="pstrUnpackedFilePath">Path where the unpacked file will be placed</param>
    ''' <remarks></remarks>
    Public Shared Sub UnPackFileFromString(ByVal pstrFileContent As String, ByVal pstrUnpackedFilePath As String, ByVal pblnKeepFileCompressed As Boolean)

        Dim lstrTempCompressedPath As String
        Dim lintPosition As Integer
        Dim lintChunkSize As Integer
        Dim lbytCompressedFileContentChunk() As Byte
        Dim lbinWriter As IO.BinaryWriter
        Dim FS As AccessControl.FileSecurity
        Dim SI As Principal.SecurityIdentifier

        ' set the temp file path to copy the binary data to 
        ' so we can give the file ALL permissions then decompress
        lstrTempCompressedPath = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString)
        lintChunkSize = 0
        lintPosition = 0
        lbinWriter = New IO.BinaryWriter(IO.File.Create(lstrTempCompressedPath))

        While lintPosition < pstrFileContent.Length

            ' define chunk size of byte array (1kb)
            If (pstrFileContent.Length - lintPosition) >= 1024 Then
                lintChunkSize = 1024
            Else
                lintChunkSize = (pstrFileContent.Length - lintPosition)
            End If

            ' get the next 1kb chunk (or bulk)
            lbytCompressedFileContentChunk = Convert.FromBase64String(pstrFileContent.Substring(lintPosition, lintChunkSize))

            ' write the file content to the output path
            lbinWriter.Write(lbytCompressedFileContentChunk)

            ' increment the position pointer for the next 
            ' file part
            lintPosition += lintChunkSize

            ' release the array
            lbytCompressedFileContentChunk = Nothing

        End While

        ' flush and close the binary array stream
        lbinWriter.Close()

        ' ensure the output directory exists
        If IO.Directory.Exists((New FileInfo(pstrUnpackedFilePath)).DirectoryName) = False Then
            IO.Directory.CreateDirectory((New FileInfo(pstrUnpackedFilePath)).DirectoryName)
        End If

        ' ensure target file does not exist
        If IO.File.Exists(pstrUnpackedFilePath) Then
            IO.File.Delete(pstrUnpackedFilePath)
        End If

        If (pblnKeepFileCompressed = False) Then

            ' now decompress the file to its target destination
            ' and delete the temp file when complete
            DeCompressFile(lstrTempCompressedPath, pstrUnpackedFilePath, True)

        Else

            ' We have been asked to keep the unpacked file compressed, please do not try and decompress it
            IO.File.Move(lstrTempCompressedPath, pstrUnpackedFilePath)

        End If

        ' get hold of the files current security settings (file ACLs exist on Windows only)
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return
        FS = System.IO.File.GetAccessControl(pstrUnpackedFilePath)

        ' create new sid for 'Everyone' group
        SI = New Principal.SecurityIdentifier(Principal.WellKnownSidType.WorldSid, Nothing)

        ' add new rule to file: everyone may read it, but not alter or replace it
        FS.AddAccessRule(New AccessControl.FileSystemAccessRule(SI, AccessControl.FileSystemRights.Read, AccessControl.AccessControlType.Allow))

        ' protect the file from inheritance, keeping the inherited rules
        FS.SetAccessRuleProtection(True, True)

        ' ensure that everyone can read this file 
        ' even if it has to be moved manually!
        IO.File.SetAccessControl(pstrUnpackedFilePath, FS)

    End Sub

#End Region

#Region " file compression routines "

    Public Shared Sub CompressFile(ByVal pstrUnCompressedFileSourcePath As String, _
                                   ByVal pstrCompressedFileTargetPath As String)
        CompressFile(pstrUnCompressedFileSourcePath, pstrCompressedFileTargetPath, False)
    End Sub

    ''' <summary>
    ''' The CompressFile method takes an input file and sends it on
    ''' to be both compressed and then saved to an output location.
    ''' </summary>
    ''' <param name="pstrCompressedFileTargetPath">Local path to where the compressed file will be written. NOTE: If this file already exists, it will be deleted and rewritten.</param>
    ''' <param name="pstrUnCompressedFileSourcePath">Local path to the file that is to be compressed</param>
    ''' <param name="pblnDeleteSourceFile">Should the source file be deleted after compression has completed?</param>
    ''' <remarks></remarks>
    Public Shared Sub CompressFile(ByVal pstrUnCompressedFileSourcePath As String, _
                                   ByVal pstrCompressedFileTargetPath As String, _
                                   ByVal pblnDeleteSourceFile As Boolean)

        Tracing.Info(TracingTypes.Connectivity, "Compressing '" & pstrUnCompressedFileSourcePath & "' to '" & pstrCompressedFileTargetPath & "'.")

        ' 1) check source and target files
        If File.Exists(pstrUnCompressedFileSourcePath) = False Then
            Tracing.Info(TracingTypes.Core, "File not found " & pstrUnCompressedFileSourcePath)
            Throw New SPFException(6715, 1806, New String() {pstrUnCompressedFileSourcePath})
        End If
        If File.Exists(pstrCompressedFileTargetPath) = True Then
            File.Delete(pstrCompressedFileTargetPath)
        End If
        If Directory.Exists((New FileInfo(pstrCompressedFileTargetPath)).DirectoryName) = False Then
            IO.Directory.CreateDirectory((New FileInfo(pstrCompressedFileTargetPath)).DirectoryName)
        End If

        ' 2) set out some initial stream objects and 
        '    byte array variables
        Dim objInputFileStream As FileStream = Nothing
        Dim objGZStream As Stream = Nothing
        Dim lngInputPosition As Long
        Dim lngTotalInputFileBytes As Long
        Dim lngTotalOutputFileBytes As Long
        Dim lobjCompressedFileTempFileStream As FileStream = Nothing
        Dim lbytBytesRead() As Byte = Nothing
        Dim lstrTempCompressedFilePath As String

        If IsFileCompressed(pstrUnCompressedFileSourcePath) Then
            Tracing.Info(TracingTypes.Core, "Source file is already compressed, copying source file to target path.")
            File.Copy(pstrUnCompressedFileSourcePath, pstrCompressedFileTargetPath)
            If pblnDeleteSourceFile Then File.Delete(pstrUnCompressedFileSourcePath)
        Else
            Try
                ' 3) open the uncompressed file
                '    for reading
                Tracing.Info(TracingTypes.Core, "Opening the file stream ('" & pstrUnCompressedFileSourcePath & "').")
                objInputFileStream = File.OpenRead(pstrUnCompressedFileSourcePath)
                lngTotalInputFileBytes = objInputFileStream.Length
                ' 4) create an intermediary file to
                '   to write the compressed file to
                ' before copying it into the string
                '   variable
                lstrTempCompressedFilePath = Path.GetTempFileName()
                lobjCompressedFileTempFileStream = New FileStream(lstrTempCompressedFilePath, FileMode.Create)
                objGZStream = New GZipStream(lobjCompressedFileTempFileStream, CompressionMode.Compress, True)

                ' 5) Compress the file
                Tracing.Info(TracingTypes.Core, "Compressing the file stream.")

                lngInputPosition = 0
                While lngInputPosition < lngTotalInputFileBytes

                    If (lngTotalInputFileBytes - lngInputPosition) > BUFFER_LENGTH Then
                        ReDim lbytBytesRead(BUFFER_LENGTH - 1)
                    Else
                        ReDim lbytBytesRead((lngTotalInputFileBytes - lngInputPosition) - 1)
                    End If

                    objInputFileStream.Read(lbytBytesRead, 0, lbytBytesRead.Length)

                    objGZStream.Write(lbytBytesRead, 0, lbytBytesRead.Length)

                    lngInputPosition += lbytBytesRead.Length

                End While

                objGZStream.Close()
                objGZStream = Nothing

                objInputFileStream.Close()
                objInputFileStream = Nothing

                lngTotalOutputFileBytes = lobjCompressedFileTempFileStream.Length

                If lngTotalOutputFileBytes > lngTotalInputFileBytes Then
                    lobjCompressedFileTempFileStream.Close()
                    lobjCompressedFileTempFileStream = Nothing

                    If File.Exists(lstrTempCompressedFilePath) = True Then
                        File.Delete(lstrTempCompressedFilePath)
                    End If

                    Tracing.Info(TracingTypes.Core, "Could not compress the file efficiently, copying the source file to the target path.")
                    File.Copy(pstrUnCompressedFileSourcePath, pstrCompressedFileTargetPath)

                Else
                    ' 6) Check compression ratio
                    Dim ldblCompressionRatio As Double = If(lngTotalInputFileBytes <> 0, lngTotalOutputFileBytes / lngTotalInputFileBytes, 1)

                    Tracing.Info(TracingTypes.Connectivity, "File compressed. Original size: " & lngTotalInputFileBytes & " bytes. compressed size: " & lngTotalOutputFileBytes & " bytes. (" & CInt(100 - (ldblCompressionRatio * 100)).ToString("G") & "% decrease).")

                    ' 7) create the header for the compressed file
                    ' and write to the output path
                    Tracing.Info(TracingTypes.Core, "Adding the file header.")

                    Dim lstrHeader As String
                    Dim lobjHeader As SortedList

                    lobjHeader = New SortedList

                    lobjCompressedFileTempFileStream.Position = 0
                    lobjHeader.Add(CRC_HK, CreateCRCHash(lobjCompressedFileTempFileStream))
                    lobjHeader.Add(ORIG_SIZE_HK, lngTotalInputFileBytes)

                    lobjCompressedFileTempFileStream.Position = 0
                    lstrHeader = ""
                    For Each de As DictionaryEntry In lobjHeader
                        If lstrHeader = "" Then
                            lstrHeader = CStr(de.Key) & "|" & CStr(de.Value)
                        Else
                            lstrHeader &= "," & CStr(de.Key) & "|" & CStr(de.Value)
                        End If
                    Next

                    lstrHeader = HEADER_START & lstrHeader & HEADER_END
                    lbytBytesRead = System.Text.Encoding.ASCII.GetBytes(lstrHeader)

                    ' writing the compressed file to the output path
                    Tracing.Info(TracingTypes.Core, "Writing the compressed stream to '" & pstrCompressedFileTargetPath & "'.")
                    Dim lobjCompressedFileOutputStream As New FileStream(pstrCompressedFileTargetPath, FileMode.Create)

                    lobjCompressedFileOutputStream.Write(lbytBytesRead, 0, lbytBytesRead.Length)

                    lngInputPosition = 0
                    While lngInputPosition < lngTotalOutputFileBytes

                        If (lngTotalOutputFileBytes - lngInputPosition) > BUFFER_LENGTH Then
                            ReDim lbytBytesRead(BUFFER_LENGTH - 1)
                        Else
                            ReDim lbytBytesRead((lngTotalOutputFileBytes - lngInputPosition) - 1)
                        End If

                        lobjCompressedFileTempFileStream.Read(lbytBytesRead, 0, lbytBytesRead.Length)

                        lobjCompressedFileOutputStream.Write(lbytBytesRead, 0, lbytBytesRead.Length)

                        lngInputPosition += lbytBytesRead.Length

                    End While

                    lobjCompressedFileOutputStream.Close()
                    lobjCompressedFileOutputStream = Nothing

                    lobjCompressedFileTempFileStream.Close()
                    lobjCompressedFileTempFileStream = Nothing

                    If File.Exists(lstrTempCompressedFilePath) = True Then
                        File.Delete(lstrTempCompressedFilePath)
                    End If
                End If
                ' 8) delete source file if required
                If pblnDeleteSourceFile Then
                    Tracing.Info(TracingTypes.Core, "Deleting source file (" & pstrUnCompressedFileSourcePath & ").")
                    File.Delete(pstrUnCompressedFileSourcePath)
                End If
            Catch ex As Exception
                Throw New SPFException(6772, 1856, ex)
            Finally
                Tracing.Info(TracingTypes.Core, "Clearing up streams.")
                ' 9) clean the streams
                If objInputFileStream Is Nothing = False Then
                    objInputFileStream.Close()
                    objInputFileStream = Nothing
                End If
                If objGZStream Is Nothing = False Then
                    objGZStream.Close()
                    objGZStream = Nothing
                End If
                If lobjCompressedFileTempFileStream Is Nothing = False Then
                    lobjCompressedFileTempFileStream.Close()
                    lobjCompressedFileTempFileStream = Nothing
                End If
                lbytBytesRead = Nothing
            End Try
        End If

    End Sub

    Public Shared Sub DeCompressFile(ByVal pstrCompressedFilePath As String, _
                                     ByVal pstrDeCompressedFilePath As String)
        DeCompressFile(pstrCompressedFilePath, pstrDeCompressedFilePath, False)
    End Sub

    ''' <summary>
    ''' Decompress an existing file into a new file/path.
    ''' </summary>
    ''' <param name="pstrCompressedFilePath">Local path to an existing file that is to be decompressed</param>
    ''' <param name="pstrDeCompressedFilePath">Local path to where the decompressed file will be written. NOTE: If this file already exists, it will be deleted and rewritten.</param>
    ''' <remarks></remarks>
    Public Shared Sub DeCompressFile(ByVal pstrCompressedFilePath As String, _
                                     ByVal pstrDeCompressedFilePath As String, _
                                     ByVal pblnDeleteSourceFile As Boolean)

        Tracing.Info(TracingTypes.Connectivity, " Preparing to DeCompress file '" & pstrCompressedFilePath & "' to '" & pstrDeCompressedFilePath & "' .")

        If IO.File.Exists(pstrDeCompressedFilePath) Then
            IO.File.Delete(pstrDeCompressedFilePath)
        End If

        If IO.Directory.Exists((New FileInfo(pstrDeCompressedFilePath)).DirectoryName) = False Then
            IO.Directory.CreateDirectory((New FileInfo(pstrDeCompressedFilePath)).DirectoryName)
        End If

        Dim lobjInputFileStream As FileStream = Nothing
        Dim lobjOutputFileStream As FileStream = Nothing
        Try
            ' open the input file stream
            Tracing.Info(TracingTypes.Core, "Opening the source file stream.")
            lobjInputFileStream = New FileStream(pstrCompressedFilePath, FileMode.Open, FileAccess.Read)

            Tracing.Info(TracingTypes.Core, "Preparing to write the decompressed data to '" & pstrDeCompressedFilePath & "'.")
            lobjOutputFileStream = New FileStream(pstrDeCompressedFilePath, FileMode.Create)

            ' decompress file stream to target
            DeCompressFile(lobjInputFileStream, lobjOutputFileStream)
        Finally
            If Not lobjInputFileStream Is Nothing Then
                lobjInputFileStream.Close()
                lobjInputFileStream = Nothing
            End If

            If Not lobjOutputFileStream Is Nothing Then
                lobjOutputFileStream.Close()
                lobjOutputFileStream = Nothing
            End If
        End Try

        ' should we delete the compressed file?
        If pblnDeleteSourceFile Then
            Tracing.Info(TracingTypes.Core, "Deleting the Source file '" & pstrCompressedFilePath & "'.")
            File.Delete(pstrCompressedFilePath)
        End If

    End Sub

    ''' <summary>
    ''' DeCompressFileStream routine that takes an input file stream
    ''' and un-compresses the data to a file stream
    ''' </summary>
    ''' <param name="pobjInputStream">Input compressed file stream (.gz) to decompress</param>
    ''' <param name="pobjOuputStream">Output File stream to decompress file into</param>
    ''' <remarks></remarks>
    Public Shared Sub DeCompressFile(ByVal pobjInputStream As Stream, ByVal pobjOuputStream As Stream)

        Dim lintChunkSize As Integer
        Dim lbytChunk() As Byte
        Dim lgzipCompressedFileStream As GZipStream
        Dim lintPosition As Long
        Dim lintSizeCheck As Long
        Dim lintOriginalFileSize As Long
        Dim lobjFileHeader As SortedList
        Dim lstrCRC As String
        Dim lbytBytesRead() As Byte
        Dim lbytHeaderByte() As Byte
        Dim lstrHeader As String
        Dim lstrHKey As String
        Dim lstrHValue As String

        If Not IsFileCompressed(pobjInputStream) Then
            Tracing.Info(TracingTypes.Core, "File is not compressed, copying source stream to target stream.")
            pobjInputStream.Position = 0
            ReDim lbytBytesRead(1023)
            lintChunkSize = lbytBytesRead.Length
            Do
                lintChunkSize = pobjInputStream.Read(lbytBytesRead, 0, lintChunkSize)
                If lintChunkSize = 0 Then Exit Do
                pobjOuputStream.Write(lbytBytesRead, 0, lintChunkSize)
            Loop
            pobjOuputStream.Flush()
        Else
            lgzipCompressedFileStream = Nothing
            Try
                lintPosition = 0
                lstrHeader = ""
                lobjFileHeader = New SortedList
                ' read the file header from the stream
                Tracing.Info(TracingTypes.Core, "Attempting to read the file header.")

                Do
                    If lstrHeader.IndexOf(HEADER_END) > -1 Then
                        Exit Do
                    Else
                        ReDim lbytHeaderByte(0)

                        ' read the next byte
                        pobjInputStream.Read(lbytHeaderByte, 0, 1)

                        lstrHeader &= Text.ASCIIEncoding.ASCII.GetString(lbytHeaderByte)

                        ' no header should be longer than 4k!
                        If lstrHeader.Length > 4096 Then
                            Tracing.Info(TracingTypes.Core, "Failed to read compressed file header, unable to continue.")
                            Throw New SPFException(6769, 1857)
                        End If

                    End If
                Loop

                lstrHeader = lstrHeader.Replace(HEADER_START, "")
                lstrHeader = lstrHeader.Replace(HEADER_END, "")

                Tracing.Info(TracingTypes.Core, "Extracting header values.")

                For Each obj As String In lstrHeader.Split(","c)
                    lstrHKey = obj.Split("|"c)(0)
                    lstrHValue = obj.Split("|"c)(1)

                    If lobjFileHeader.Contains(lstrHKey) = False Then
                        lobjFileHeader.Add(lstrHKey, lstrHValue)
                    End If
                Next

                Tracing.Info(TracingTypes.Core, "Running a CRC check on the compressed data.")
                lstrCRC = CStr(lobjFileHeader(CRC_HK))

                lintOriginalFileSize = pobjInputStream.Position
                pobjInputStream.Position = lintOriginalFileSize
                lintSizeCheck = CLng(CStr(lobjFileHeader(ORIG_SIZE_HK)))

                ' create a gzip stream over the top
                ' of the original file stream
                Tracing.Info(TracingTypes.Core, "Decompressing the file stream.")
                lgzipCompressedFileStream = New GZipStream(pobjInputStream, CompressionMode.Decompress)

                lintPosition = 0
                While lintPosition < lintSizeCheck

                    If (lintSizeCheck - lintPosition) > BUFFER_LENGTH Then
                        ReDim lbytChunk(BUFFER_LENGTH - 1)
                    Else
                        ReDim lbytChunk((lintSizeCheck - lintPosition) - 1)
                    End If

                    lintChunkSize = lgzipCompressedFileStream.Read(lbytChunk, 0, lbytChunk.Length)
                    If lintChunkSize = 0 Then Exit While

                    pobjOuputStream.Write(lbytChunk, 0, lintChunkSize)

                    lintPosition += lintChunkSize

                End While

                lgzipCompressedFileStream.Close()
                lgzipCompressedFileStream = Nothing

            Catch ex As Exception
                Tracing.Info(TracingTypes.Core, "File decompression failed.")
                Throw New SPFException(6771, 1859, ex)
            Finally
                ' clean up stream
                Tracing.Info(TracingTypes.Core, "Cleaning up the streams.")
                If lgzipCompressedFileStream Is Nothing = False Then
                    lgzipCompressedFileStream.Close()
                    lgzipCompressedFileStream = Nothing
                End If
                lbytChunk = Nothing
            End Try

        End If

    End Sub

#End Region

#Region " file compression routines (working with temp files) "
    ''' <summary>
    ''' Take a compress file and decompress it into the temp directory
    ''' </summary>
    ''' <param name="pstrCompressedFilePath">Path to the compressed file</param>
    ''' <returns>Path to the decompressed file</returns>
    ''' <remarks></remarks>
    Public Shared Function DeCompressFileToTempDir(ByVal pstrCompressedFilePath As String) As String
        Dim lstrDeCompressFileSavePath As String

        lstrDeCompressFileSavePath = IO.Path.Combine( _
                                         IO.Path.GetTempPath(), _
                                         IO.Path.Combine(Guid.NewGuid.ToString, (New FileInfo(pstrCompressedFilePath)).Name))

        DeCompressFile(pstrCompressedFilePath, lstrDeCompressFileSavePath)

        Return lstrDeCompressFileSavePath

    End Function

    ''' <summary>
    ''' Takes an input file path and compresses it to the temp directory.
    ''' The resulting file has a random folder name.
    ''' </summary>
    ''' <param name="pstrUnCompressedFileSourcePath">Path to the file that contains the 
    ''' uncompressed raw data to be compressed into a gzip file</param>
    ''' <returns>Path to the compressed file</returns>
    Public Shared Function CompressFileToTempDir(ByVal pstrUnCompressedFileSourcePath As String) As String
        Return CompressFileToTempDir(pstrUnCompressedFileSourcePath, False)
    End Function
    Public Shared Function CompressFileToTempDir(ByVal pstrUnCompressedFileSourcePath As String, ByVal pblnDeleteSourceFile As Boolean) As String
        Dim lstrCompressFileSavePath As String

        lstrCompressFileSavePath = IO.Path.Combine( _
                                         IO.Path.GetTempPath(), _
                                         IO.Path.Combine(Guid.NewGuid.ToString, (New FileInfo(pstrUnCompressedFileSourcePath)).Name))

        CompressFile(pstrUnCompressedFileSourcePath, lstrCompressFileSavePath, pblnDeleteSourceFile)

        Return lstrCompressFileSavePath
    End Function

    ''' <summary>
    ''' IsFileCompressed routine that accepts a file path and then 
    ''' checks the content of the file to see if it is identified as being
    ''' a compressed (gzipped) file
    ''' </summary>
    ''' <param name="pstrFilePath">Fully qualified path to the file to query</param>
    ''' <returns>True if compressed/GZIPPED file, otherwise false</returns>
    ''' <remarks></remarks>
    Public Shared Function IsFileCompressed(ByVal pstrFilePath As String) As Boolean

        Tracing.Info(TracingTypes.Core, "Checking compression status of file: '" & pstrFilePath & "'.")

        Dim lblnIsFileCompressed As Boolean = False
        Dim lobjFS As FileStream = Nothing

        If IO.File.Exists(pstrFilePath) Then

            Try

                Tracing.Info(TracingTypes.Core, "Opening the file stream.")
                lobjFS = New FileStream(pstrFilePath, FileMode.Open, FileAccess.Read)

                lblnIsFileCompressed = IsFileCompressed(lobjFS)

                lobjFS.Close()
                lobjFS = Nothing

            Finally

                If Not lobjFS Is Nothing Then
                    lobjFS.Close()
                    lobjFS = Nothing
                End If

            End Try

        End If

        Return lblnIsFileCompressed

    End Function

    ''' <summary>
    ''' IsFileCompressed routine that accepts a stream and then 
    ''' checks the content of the stream to see if it is identified as being
    ''' a compressed (gzipped) file
    ''' </summary>
    ''' <param name="pobjStream">Stream object of file to check</param>
    ''' <returns>True if compressed/GZIPPED file, otherwise false</returns>
    ''' <remarks></remarks>
    Public Shared Function IsFileCompressed(ByVal pobjStream As Stream) As Boolean

        Tracing.Info(TracingTypes.Core, "Attempting to read the file header.")

        Dim lblnIsFileCompressed As Boolean = False

        Dim lbytFileHeader() As Byte

        ReDim lbytFileHeader(HEADER_START.Length - 1)

        pobjStream.Read(lbytFileHeader, 0, lbytFileHeader.Length)

        If (Text.ASCIIEncoding.ASCII.GetString(lbytFileHeader) = HEADER_START) Then lblnIsFileCompressed = True

        If lblnIsFileCompressed Then
            Tracing.Info(TracingTypes.Core, "File is compressed.")
        Else
            Tracing.Info(TracingTypes.Core, "File is not compressed.")
        End If

        Return lblnIsFileCompressed

    End Function

    ''' <summary>
    ''' CleanFileName routine that removes any invalid file name characters
    ''' </summary>
    ''' <param name="pstrFileName">Name to clean</param>
    ''' <returns>Cleaned name</returns>
    ''' <remarks></remarks>
    Public Shared Function CleanFileName(ByVal pstrFileName As String) As String

        Dim lobjStringBuilder As Text.StringBuilder = New Text.StringBuilder
        Dim lchrInvalidCharacters() As Char = System.IO.Path.GetInvalidFileNameChars()
        Dim lchrCurrentChar As Char

        For Each lchrCurrentChar In pstrFileName

            If lchrInvalidCharacters.Contains(lchrCurrentChar) = False Then
                lobjStringBuilder.Append(lchrCurrentChar)
            End If

        Next

        Return lobjStringBuilder.ToString

    End Function

    ''' <summary>
    ''' Extract the CRC from the compressed file header.
    ''' </summary>
    ''' <param name="pstrFilePath">Full path to compressed file</param>
    ''' <returns>CRC if compressed otherwise an empty string</returns>
    ''' <remarks></remarks>
    Public Shared Function ExtractFileCRC(ByVal pstrFilePath As String) As String
        Dim lstrReturn As String = String.Empty
        If FileUtilities.IsFileCompressed(pstrFilePath) Then
            Dim lobjFS As FileStream = Nothing

            Try
                Tracing.Info(TracingTypes.Core, "Opening the source file stream.")
                lobjFS = New FileStream(pstrFilePath, FileMode.Open, FileAccess.Read)
                Dim lbytFileContentChunk() As Byte

                Try

                    Dim lintPosition As Long
                    Dim lobjFileHeader As SortedList
                    Dim lbytBytesRead() As Byte
                    Dim lstrHeader As String
                    Dim lstrHKey As String
                    Dim lstrHValue As String

                    lintPosition = 0
                    lstrHeader = ""
                    lobjFileHeader = New SortedList
                    ' read the file header from the stream
                    Tracing.Info(TracingTypes.Core, "Attempting to read the file header.")

                    Do
                        If lstrHeader.IndexOf(HEADER_END) > -1 Then
                            Exit Do
                        Else
                            ReDim lbytBytesRead(0)

                            ' read the next byte
                            lobjFS.Read(lbytBytesRead, 0, 1)

                            lstrHeader &= Text.ASCIIEncoding.ASCII.GetString(lbytBytesRead)

                            ' no header should be longer than 4k!
                            If lstrHeader.Length > 4096 Then
                                Tracing.Info(TracingTypes.Core, "Failed to read compressed file header, unable to continue.")
                                Throw New SPFException(6769, 1857)
                            End If

                        End If
                    Loop

                    lstrHeader = lstrHeader.Replace(HEADER_START, "")
                    lstrHeader = lstrHeader.Replace(HEADER_END, "")

                    Tracing.Info(TracingTypes.Core, "Extracting header values.")

                    For Each obj As String In lstrHeader.Split(","c)
                        lstrHKey = obj.Split("|"c)(0)
                        lstrHValue = obj.Split("|"c)(1)

                        If lobjFileHeader.Contains(lstrHKey) = False Then
                            lobjFileHeader.Add(lstrHKey, lstrHValue)
                        End If
                    Next

                    lstrReturn = CStr(lobjFileHeader(CRC_HK))

                Catch ex As Exception
                    Tracing.Info(TracingTypes.Core, "File decompression failed.")
                    Throw New SPFException(6771, 1859, ex)
                Finally
                    lbytFileContentChunk = Nothing
                End Try
            Finally
                If Not lobjFS Is Nothing Then
                    lobjFS.Close()
                    lobjFS = Nothing
                End If
            End Try
        End If
        Return lstrReturn
    End Function

    ''' <summary>
    ''' CreateHash routine that creates an SHA1 hash code for the content
    ''' of the stream supplied.
    ''' </summary>
    ''' <param name="lobjInputFile">File content to create hash for</param>
    ''' <returns>SHA1 Hashcode from compressed file to ensure files are uncorrupted on download</returns>
    ''' <remarks></remarks>
    Private Shared Function CreateCRCHash(ByVal lobjInputFile As Stream) As String

        Using lobjHashProvider As New SHA1CryptoServiceProvider

            Dim lstrCrcHash As String

            lstrCrcHash = Convert.ToBase64String(lobjHashProvider.ComputeHash(lobjInputFile))

            If lstrCrcHash.IndexOf(","c) > 0 Then lstrCrcHash.Replace(",", "")

            Return lstrCrcHash

        End Using

    End Function

#End Region

#Region " File download routines "

    ''' <summary>
    ''' Download the file to a new file in the Temp directory.
    ''' </summary>
    ''' <param name="pstrFileDownloadURL">URL to the file to download</param>
    ''' <returns>A path to the downloaded file within the temp directory.</returns>
    ''' <remarks>The file is returned in its uncompressed form.</remarks>
    Public Shared Function DownloadFileToTempDir(ByVal pstrFileDownloadURL As String) As String
        Return DownloadFileToTempDir(pstrFileDownloadURL, False)
    End Function

    ''' <summary>
    ''' Download the file to a new file in the Temp directory.
    ''' </summary>
    ''' <param name="pstrFileDownloadURL">URL to the file to download</param>
    ''' <param name="pblnKeepFileCompressed">Keep the file compressed.</param>
    ''' <returns>A path to the downloaded file within the temp directory.</returns>
    ''' <remarks>Setting pblnKeepFileCompressed to True leaves the file as it is 
    ''' on the file stream, False results in the file being returned in its 
    ''' uncompressed form</remarks>
    Public Shared Function DownloadFileToTempDir(ByVal pstrFileDownloadURL As String, _
                                                 ByVal pblnKeepFileCompressed As Boolean) As String

        Dim lstrDownloadFileSavePath As String
        Dim lstrDownloadFile As String

        lstrDownloadFile = pstrFileDownloadURL.Substring(pstrFileDownloadURL.LastIndexOf("/") + 1, pstrFileDownloadURL.Length - pstrFileDownloadURL.LastIndexOf("/") - 1)

        lstrDownloadFileSavePath = IO.Path.Combine(IO.Path.GetTempPath, lstrDownloadFile)

        DownloadFile(pstrFileDownloadURL, lstrDownloadFileSavePath, pblnKeepFileCompressed)

        Return lstrDownloadFileSavePath

    End Function

    Public Shared Sub DownloadFile(ByVal pstrFileDownloadURL As String, _
                                   ByVal pstrDownloadPath As String)
        DownloadFile(pstrFileDownloadURL, pstrDownloadPath, False)
    End Sub

    ''' <summary>
    ''' File download routine that takes the supplied file and url location 
    ''' path of the downloadable file, attempts to download the file from 
    ''' the targeted server and save the file locally on the server ready
    ''' to be un-compressed back to its original form
    ''' </summary>
    ''' <param name="pstrFileDownloadURL">Path to the location of the file that is ready for downloading</param>
    ''' <param name="pstrDownloadPath">File location to load the file to (file path and name)</param>
    ''' <remarks></remarks>
    Public Shared Sub DownloadFile(ByVal pstrFileDownloadURL As String, _
                                   ByVal pstrDownloadPath As String, _
                                   ByVal pblnKeepFileCompressed As Boolean)

        If IO.File.Exists(pstrDownloadPath) Then
            IO.File.Delete(pstrDownloadPath)
        End If

        Tracing.Info(TracingTypes.Core, "Validating URL '" & pstrFileDownloadURL & "'.")

        Dim lstrHelperPath As String
        Dim lobjDownloadFileInfo As FileInfo
        Dim lobjWebClient As WebClient

        Dim lstrTrrLocationFileServiceTimeOut As String
        Dim lintTimeOut As Integer = 40000

        lstrTrrLocationFileServiceTimeOut = ConfigurationManager.AppSettings("FileServiceTimeout")
        If lstrTrrLocationFileServiceTimeOut Is Nothing = False Then
            Dim lTimeOutValue As Integer
            If Integer.TryParse(lstrTrrLocationFileServiceTimeOut, lTimeOutValue) Then
                lintTimeOut = (lTimeOutValue * 1000)
            End If
        End If

        Dim lstrFileSavePath As String
        TransactionHelper.AcceptSSLCertificatePolicy(pstrFileDownloadURL)
        ' create a file download helper directory in the
        ' temp folder within the running instance
        lstrHelperPath = System.IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString)

        Try

            ' create the helper path
            IO.Directory.CreateDirectory(lstrHelperPath)

            ' set the final output path
            lobjDownloadFileInfo = New FileInfo(pstrDownloadPath)

            If IO.Directory.Exists(lobjDownloadFileInfo.DirectoryName) = False Then
                IO.Directory.CreateDirectory(lobjDownloadFileInfo.DirectoryName)
            End If
            lstrFileSavePath = IO.Path.Combine(lstrHelperPath, lobjDownloadFileInfo.Name)

            Tracing.Info(TracingTypes.Connectivity, "Downloading file from '" & pstrFileDownloadURL & "' to '" & lstrFileSavePath & "'.")

            ' attempt to download the file into the helper path
            lobjWebClient = New TimeoutWebClient(lintTimeOut)
            lobjWebClient.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
            lobjWebClient.Credentials = System.Net.CredentialCache.DefaultCredentials
            lobjWebClient.Proxy = System.Net.WebRequest.DefaultWebProxy

            lobjWebClient.DownloadFile(pstrFileDownloadURL, lstrFileSavePath)

            lobjWebClient = Nothing

            If pblnKeepFileCompressed = False Then
                ' decompress the file to the root of the output directory
                ' delete the compressed file when complete
                Tracing.Info(TracingTypes.Core, "Decompressing the downloaded file to '" & pstrDownloadPath & "'.")
                DeCompressFile(lstrFileSavePath, pstrDownloadPath, True)
            Else
                Tracing.Info(TracingTypes.Core, "Moving the downloaded file to '" & pstrDownloadPath & "'.")
                File.Move(lstrFileSavePath, pstrDownloadPath)
            End If

        Catch e As WebException

            Dim lwebStatus As System.Net.WebExceptionStatus = e.Status

            Tracing.Info(TracingTypes.Core, "DownloadFile: Failed to download file to server. Web Exception Status: " & lwebStatus.ToString)
            Tracing.Error(TracingTypes.Core, e)

            'Is there an existing file server at the address?
            If e.Message.Contains("(404) Not Found") Then
                Tracing.Warning(TracingTypes.Core, "No File Service available at specified address: " & pstrFileDownloadURL.ToLower)

                'Current FileService is not available
                Throw New SPFException(16104, 2243, _
                                       New String() {pstrFileDownloadURL.ToLower, "Web Exception Status: " & lwebStatus.ToString}, _
                                       New Exception("File download failed.", e))

            End If

            'There is a file service. The file does not exist or something went wrong.
            Throw New SPFException(6717, 1855, _
                                   New String() {pstrFileDownloadURL.ToLower, "Web Exception Status: " & lwebStatus.ToString}, e)

        Catch ex As Exception

            Tracing.Info(TracingTypes.Core, "DownloadFile: Failed to download file to server")
            Tracing.Error(TracingTypes.Core, ex)

            Throw New SPFException(6717, 1855, ex)

        Finally
            If IO.Directory.Exists(lstrHelperPath) Then
                If IO.Directory.GetFiles(lstrHelperPath).Length = 0 Then
                    IO.Directory.Delete(lstrHelperPath)
                End If
            End If
            GC.Collect()
        End Try

        Tracing.Info(TracingTypes.Core, "Transaction complete.")

    End Sub

#End Region

#Region " File Upload routines "

    Public Shared Sub UploadFile(ByVal pstrSessionID As String, _
                                 ByVal pstrUploadURL As String, _
                                 ByVal pstrUploadFilePath As String)
        UploadFile(pstrSessionID, pstrUploadURL, pstrUploadFilePath, 0)
    End Sub

    Public Shared Sub UploadFile(ByVal pstrSessionID As String, _
                                 ByVal pstrUploadURL As String, _
                                 ByVal pstrUploadFilePath As String, _
                                 ByVal pintTimeOutMilliseconds As Integer)
        UploadFile(pstrSessionID, pstrUploadURL, pstrUploadFilePath, pintTimeOutMilliseconds, False)
    End Sub

    Public Shared Sub UploadFile(ByVal pstrSessionID As String, _
                                 ByVal pstrUploadURL As String, _
                                 ByVal pstrUploadFilePath As String, _
                                 ByVal pintTimeOutMilliseconds As Integer, _
                                 ByVal pblnRemoveLocalFile As Boolean)
        UploadFile(pstrSessionID, pstrUploadURL, pstrUploadFilePath, pintTimeOutMilliseconds, pblnRemoveLocalFile, String.Empty)
    End Sub

    Public Shared Sub UploadFile(ByVal pstrSessionID As String, _
                                 ByVal pstrUploadURL As String, _
                                 ByVal pstrUploadFilePath As String, _
                                 ByVal pintTimeOutMilliseconds As Integer, _
                                 ByVal pblnRemoveLocalFile As Boolean, _
                                 ByVal pstrTargetFileName As String)
        UploadFile(pstrSessionID, pstrUploadURL, pstrUploadFilePath, pintTimeOutMilliseconds, pblnRemoveLocalFile, pstrTargetFileName, False)
    End Sub

    Public Shared Sub UploadFile(ByVal pstrSessionID As String, _
                                 ByVal pstrUploadURL As String, _
                                 ByVal pstrUploadFilePath As String, _
                                 ByVal pintTimeOutMilliseconds As Integer, _
                                 ByVal pblnRemoveLocalFile As Boolean, _
                                 ByVal pstrTargetFileName As String, _
                                 ByVal pblnIsNonTemplateFile As Boolean)

        With New FileTransactionClasses.UploadTransaction
            .UploadLargeFiles = pblnIsNonTemplateFile
            .Timeout = pintTimeOutMilliseconds

            .StartTransaction(pstrSessionID, pstrUploadURL)
            .AddFile(pstrUploadFilePath, pstrTargetFileName)
            .EndTransaction(pblnRemoveLocalFile)
        End With

    End Sub

#End Region


    Private Class TimeoutWebClient
        Inherits WebClient

        Private ReadOnly mintTimeOut As Integer

        Public Sub New(ByVal pintTimeOut As Integer)
            mintTimeOut = pintTimeOut
        End Sub

        Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
            Dim lobjRequest As WebRequest = MyBase.GetWebRequest(address)
            If lobjRequest IsNot Nothing Then lobjRequest.Timeout = mintTimeOut
            Dim lobjHttpRequest As HttpWebRequest = TryCast(lobjRequest, HttpWebRequest)
            If lobjHttpRequest IsNot Nothing Then lobjHttpRequest.ReadWriteTimeout = mintTimeOut
            Return lobjRequest
        End Function
    End Class

End Class
End Namespace
