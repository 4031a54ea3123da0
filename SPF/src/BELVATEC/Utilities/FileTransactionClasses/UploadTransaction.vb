' Uploads a batch of local files to a server as one transaction. StartTransaction must run first:
' it checks the session ID and URL, rewrites the URL for the chosen transport, applies a default
' timeout and creates the empty file list. AddFile then queues files, and EndTransaction uploads
' them in the order added. UploadLargeFiles picks the transport, either a multipart HTTP POST to
' an upload.aspx page or a streamed WCF net.tcp call to spffileservice.svc. It must be set before
' StartTransaction, because the URL is built there. Both transports compress each file into a
' temporary folder first and delete that folder afterwards, on success or failure.
Imports System.Xml
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports SPF.Utilities
Imports System.Runtime.InteropServices
Imports SPF.Common
Imports SPF.Diagnostics

Namespace SPF.Utilities.FileTransactionClasses

''' <summary>
''' COM clients see only _UploadTransaction (ClassInterfaceType.None). UploadLargeFiles is not
''' declared on that interface, so it can be set only through the class type itself.
''' </summary>
<ProgId("BELVATECFileTransaction.UploadTransaction"), _
 Guid("54e474d1-5a54-42f2-a63c-bde073aa5bd6"), _
 ClassInterface(ClassInterfaceType.None)> _
Public Class UploadTransaction
    Implements _UploadTransaction
    ''' <summary>
    ''' Request timeout in milliseconds for the HTTP path; StartTransaction replaces 0 with 40000,
    ''' which is 40 seconds. The net.tcp path ignores it and uses its own binding timeouts.
    ''' </summary>
    Private mintTimeout As Integer
    ''' <summary>
    ''' Set only by StartTransaction, either ending in upload.aspx or rewritten to a net.tcp
    ''' spffileservice.svc address.
    ''' </summary>
    Private mstrTargetURL As String
    Private mstrSessionID As String
    ''' <summary>
    ''' Created by StartTransaction, so AddFile and EndTransaction called before it find Nothing
    ''' here. A second StartTransaction discards any files already queued.
    ''' </summary>
    Private mcolFilesToUpload As List(Of FileInfoAndTargetName)
    Private Const BLOCK_SIZE As Integer = 1024
    Private mblnUploadLargeFiles As Boolean
    ''' <summary>
    ''' Pairs a queued local file with the name the server should receive; AddFile fills in the
    ''' local file name when none is given.
    ''' </summary>
    Private Class FileInfoAndTargetName
        Public Sub New(ByVal pobjFileInfo As FileInfo, _
                       ByVal pstrTargetFileName As String)
            Me.TargetFileName = pstrTargetFileName
            Me.FileInfo = pobjFileInfo
        End Sub
        Public Property TargetFileName As String
        Public Property FileInfo As FileInfo
    End Class

#Region "Public Properties"
    Public Property Timeout As Integer Implements _UploadTransaction.Timeout
        Get
            Return mintTimeout
        End Get
        Set(value As Integer)
            mintTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Read both in StartTransaction, to build the URL, and in EndTransaction, to pick the upload
    ''' method, so changing it between the two mismatches transport and address.
    ''' </summary>
    Public Property UploadLargeFiles As Boolean
        Get
            Return mblnUploadLargeFiles
        End Get
        Set(value As Boolean)
            mblnUploadLargeFiles = value
        End Set
    End Property

#End Region

    Public Sub StartTransaction(ByVal pstrSessionID As String, _
                                      ByVal pstrTargetURL As String) Implements _UploadTransaction.StartTransaction
        Tracing.Info(Diagnostics.TracingTypes.Core, "Creating file upload transaction.")

        If pstrSessionID Is Nothing OrElse pstrSessionID = "" Then
            Throw New Exception("Invalid session ID, cannot continue.")
        End If

        If pstrTargetURL Is Nothing OrElse pstrTargetURL = "" Then
            Throw New Exception("No URL specified, cannot continue.")
        End If

        ' Matching is done on a lowercased copy, so "Upload.ASPX" is found too. The HTTP branch
        ' still appends to the original-case URL, while the large-file branch continues with the
        ' lowercased one.
        Dim lstrURL As String = pstrTargetURL.ToLower()

        If Not mblnUploadLargeFiles Then
            If lstrURL.IndexOf("upload.aspx") = -1 Then
                If pstrTargetURL.LastIndexOf("/"c) = pstrTargetURL.Length - 1 Then
                    pstrTargetURL &= "upload.aspx"
                Else
                    pstrTargetURL &= "/upload.aspx"
                End If
            End If
        Else
            ' Net tcp is required to be used to stream the file
            If lstrURL.IndexOf("upload.aspx") > -1 Then
                pstrTargetURL = lstrURL.Replace("upload.aspx", "spffileservice.svc")

            ElseIf lstrURL.IndexOf("spffileservice.svc") = -1 Then
                pstrTargetURL = Path.Combine(lstrURL, "spffileservice.svc").Replace(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            End If
            Dim lobjUri = New System.Uri(pstrTargetURL)
            ' Only the leading scheme is swapped. The port
            ' stays whatever the URL carried.
            pstrTargetURL = Uri.UriSchemeNetTcp & pstrTargetURL.ToLower().Substring(lobjUri.Scheme.Length)
        End If

        ' Get the time out for the request.
        If Me.Timeout = 0 Then
            Me.Timeout = 40000
        End If

        Tracing.Info(Diagnostics.TracingTypes.Core, "Validating file upload transaction URL.")
        ' The callback is installed only if "https" appears anywhere in the final URL. A rewritten
        ' net.tcp address holds that text only if its host or path contains it.
        TransactionHelper.AcceptSSLCertificatePolicy(pstrTargetURL)

        ' State is stored only after every check has passed, so a failed call leaves the previous
        ' transaction's URL, session and queue untouched.
        mstrTargetURL = pstrTargetURL
        mstrSessionID = pstrSessionID
        mcolFilesToUpload = New List(Of FileInfoAndTargetName)
    End Sub

    Public Sub AddFile(ByVal pstrFilePath As String) Implements _UploadTransaction.AddFile
        ' An empty target name makes the other overload fall back to the file's own name.
        AddFile(pstrFilePath, String.Empty)
    End Sub

    Public Sub AddFile(ByVal pstrFilePath As String, ByVal pstrTargetFileName As String) Implements _UploadTransaction.AddFile
        Tracing.Info(Diagnostics.TracingTypes.Core, "Adding file '" & pstrFilePath & "' to the transaction.")

        ' Missing files are rejected when they are queued rather than at upload time; the
        ' SPFException carries the path as its only argument.
        If Not File.Exists(pstrFilePath) Then
            Tracing.Info(Diagnostics.TracingTypes.Core, "File not found " & pstrFilePath)
            Throw New SPFException(6715, 1806, New String() {pstrFilePath})
        End If

        Dim lobjFile As New FileInfo(pstrFilePath)

        ' Example: "C:\data\report.txt" with no target name is sent as "report.txt". Duplicate
        ' paths are not detected, so a file added twice is uploaded twice.
        If String.IsNullOrEmpty(pstrTargetFileName) Then
            pstrTargetFileName = lobjFile.Name
        End If

        mcolFilesToUpload.Add(New FileInfoAndTargetName(lobjFile, pstrTargetFileName))
    End Sub

    ''' <summary>
    ''' Files upload one at a time in queue order. The first failure ends the loop by exception:
    ''' earlier files are already uploaded (and deleted when requested), while later ones are
    ''' neither sent nor removed. The queue is not cleared afterwards.
    ''' </summary>
    Public Sub EndTransaction(ByVal pblnRemoveLocalFiles As Boolean) Implements _UploadTransaction.EndTransaction
        Tracing.Info(Diagnostics.TracingTypes.Core, "Beginning upload transaction.")

        ' An empty queue returns without any network traffic.
        If mcolFilesToUpload.Count = 0 Then
            Exit Sub
        End If

        For Each lobjFile As FileInfoAndTargetName In mcolFilesToUpload
            If mblnUploadLargeFiles Then
                UploadFileUsingNetTcp(lobjFile)
            Else
                UploadFile(lobjFile)
            End If

            ' A local file is deleted only after its own upload returned without error.
            If pblnRemoveLocalFiles Then
                lobjFile.FileInfo.Delete()
            End If
        Next

        Tracing.Info(Diagnostics.TracingTypes.Core, "Transaction complete.")
    End Sub

    ''' <summary>
    ''' Sends one file as a multipart/form-data POST in three stages. A HEAD request first
    ''' authenticates the connection, then the file is compressed to a temporary file, then header,
    ''' compressed bytes and footer are streamed in a POST whose XML reply is checked for success.
    ''' Every failure is rethrown as an SPFException, and the Finally block removes the temporary
    ''' folder.
    ''' </summary>
    Private Sub UploadFile(ByVal pobjFileAndTargetName As FileInfoAndTargetName)
        Dim lobjFile As FileInfo = pobjFileAndTargetName.FileInfo
        Dim lstrTargetFileName As String = pobjFileAndTargetName.TargetFileName

        If lobjFile Is Nothing Then Throw New ArgumentNullException("pobjFile")
        If Not lobjFile.Exists Then Throw New ArgumentException("File not found")

        ' Compress the file
        Dim lstrCompressedFile As String = ""

        Try
            Tracing.Info(Diagnostics.TracingTypes.Core, "Preparing to upload file '" & lobjFile.FullName & "'.")

            Dim lobjRequest As HttpWebRequest
            lobjRequest = HttpWebRequest.Create(mstrTargetURL)
            lobjRequest.Proxy = WebRequest.DefaultWebProxy()
            lobjRequest.Credentials = CredentialCache.DefaultCredentials()
            ' Authenticated connection sharing lets the later POST reuse the connection this HEAD
            ' request authenticated with the default credentials.
            lobjRequest.UnsafeAuthenticatedConnectionSharing = True
            lobjRequest.UserAgent = "Upload Test"
            lobjRequest.Method = "HEAD"
            If mintTimeout <> 0 Then lobjRequest.Timeout = mintTimeout

            Tracing.Info(Diagnostics.TracingTypes.Core, "Sending HEAD request to pre-authenticate the connection '" & mstrTargetURL & "'.")
            Dim lobjWebResponse As HttpWebResponse
            lobjWebResponse = lobjRequest.GetResponse()
            Tracing.Info(Diagnostics.TracingTypes.Core, "Connection has now been pre-authenticated.")
            lobjWebResponse.Close()

            Tracing.Info(Diagnostics.TracingTypes.Core, "Compressing the file into the temp dir.")
            ' Compression happens only after the HEAD request succeeded, so an unreachable server
            ' leaves no temporary file behind.
            lstrCompressedFile = FileUtilities.CompressFileToTempDir(lobjFile.FullName)
            Tracing.Info(Diagnostics.TracingTypes.Core, "File compressed to '" & lstrCompressedFile & "'.")

            ' The boundary is ten dashes plus the current tick count in lowercase hex; for
            ' example, a tick count of 255 would give "ff".
            Dim lstrBoundary As String = "----------" & DateTime.Now.Ticks.ToString("x", Globalization.NumberFormatInfo.InvariantInfo)
            Dim postFooter As Byte()
            Dim postHeader As Byte()
            Dim lobjStrBuilder As StringBuilder

            ' Write footer
            postFooter = System.Text.Encoding.ASCII.GetBytes("" & vbCrLf _
                        & "--" & lstrBoundary & "--" & vbCrLf)

            ' Write header
            lobjStrBuilder = New StringBuilder
            ' The part header announces a single form field named "file" whose filename is the
            ' target name. It ends with a blank line (two CRLFs) before the data. The footer's
            ' leading CRLF then closes the data before the final "--boundary--" line.
            lobjStrBuilder.Append("--")
            lobjStrBuilder.Append(lstrBoundary)
            lobjStrBuilder.Append(vbCrLf)
            lobjStrBuilder.Append("Content-Disposition: form-data; ")
            lobjStrBuilder.Append("name=""file""; ")
            lobjStrBuilder.Append("filename=""" + lstrTargetFileName + """")
            lobjStrBuilder.Append(vbCrLf)
            lobjStrBuilder.Append("Content-Type: ")
            lobjStrBuilder.Append("application/octet-stream")
            lobjStrBuilder.Append(vbCrLf)
            lobjStrBuilder.Append(vbCrLf)
            ' UTF-8 lets a non-ASCII target file name survive; the footer holds only ASCII
            ' characters.
            postHeader = System.Text.Encoding.UTF8.GetBytes(lobjStrBuilder.ToString)

            Tracing.Info(Diagnostics.TracingTypes.Core, "File upload target URL: " & mstrTargetURL)

            ' Request a file upload
            lobjRequest = HttpWebRequest.Create(mstrTargetURL)
            ' The session ID travels as a custom HTTP header rather than as a form field.
            lobjRequest.Headers.Add("SessionID", mstrSessionID)

            ' Get the time out for the request.
            If mintTimeout <> 0 Then
                lobjRequest.Timeout = mintTimeout
            End If

            lobjRequest.Proxy = WebRequest.DefaultWebProxy()
            lobjRequest.Credentials = CredentialCache.DefaultCredentials()
            lobjRequest.KeepAlive = True
            lobjRequest.UnsafeAuthenticatedConnectionSharing = True
            lobjRequest.ContentType = "multipart/form-data; boundary=" + lstrBoundary
            lobjRequest.Method = "POST"
            ' With write buffering off and chunked sending on, the body is streamed out as it is
            ' written instead of being held in memory.
            lobjRequest.AllowWriteStreamBuffering = False
            lobjRequest.SendChunked = True

            ' Write data
            Dim postDataLength As Long = postHeader.Length + New FileInfo(lstrCompressedFile).Length + postFooter.Length
            ' The length is header bytes plus compressed file size plus footer bytes. For example,
            ' a 150-byte header, a 1,000,000-byte file and a 33-byte footer give 1,000,183.
            lobjRequest.ContentLength = postDataLength

            Using myRequestStream As Stream = lobjRequest.GetRequestStream()
                ' Write the header
                myRequestStream.Write(postHeader, 0, postHeader.Length)

                ' Write the file
                Using lobjFileStream As New FileStream(lstrCompressedFile, FileMode.Open, FileAccess.Read)
                    Dim lintRemainingSize As Integer = lobjFileStream.Length
                    Dim lintReadLength As Integer
                    ' New Byte(n) declares an upper bound, so each full buffer holds 4,194,305
                    ' bytes. Example: a 10,000,000-byte file goes out as two full buffers and then
                    ' a final one sized to the remaining 1,611,390 bytes. The count drops by what
                    ' Read actually returned, so short reads just take extra passes.
                    Dim ldatBuffer As Byte() = New Byte(4 * 1024 * 1024 * 1) {}
                    While lintRemainingSize > 0
                        If lintRemainingSize > 4 * 1024 * 1024 * 1 Then
                            ldatBuffer = New Byte(4 * 1024 * 1024 * 1) {}
                        Else
                            ldatBuffer = New Byte(lintRemainingSize - 1) {}
                        End If
                        lintReadLength = lobjFileStream.Read(ldatBuffer, 0, ldatBuffer.Length)
                        myRequestStream.Write(ldatBuffer, 0, lintReadLength)
                        lintRemainingSize -= lintReadLength
                    End While
                End Using

                ' Write the footer
                myRequestStream.Write(postFooter, 0, postFooter.Length)
            End Using

            Tracing.Info(Diagnostics.TracingTypes.Core, "Reading response stream")
            ' Get the response and then get the reply.
            lobjWebResponse = lobjRequest.GetResponse()
            Using lobjResponseStream As Stream = lobjWebResponse.GetResponseStream
                Tracing.Info(Diagnostics.TracingTypes.Core, "Read response stream")
                ' Read the stream
                Using lobjReader As New StreamReader(lobjResponseStream, System.Text.Encoding.UTF8)
                    Dim lstrResponse As String = lobjReader.ReadToEnd()
                    Tracing.Info(Diagnostics.TracingTypes.Core, "File upload response: " & lstrResponse)

                    ' Turn the reply in to an XML doc so that we can check it.
                    Tracing.Info(Diagnostics.TracingTypes.Core, "Loading server response in to xml document.")
                    Dim lobjResponseXml As New XmlDocument
                    ' LoadXml throws for a reply that is not XML, and a reply without a
                    ' Reply/Success node fails on the InnerText access. Both end in the generic
                    ' catch and become SPFException 16121.
                    lobjResponseXml.LoadXml(lstrResponse)
                    Tracing.Info(Diagnostics.TracingTypes.Core, "Finished loading server response in to xml document.")

                    If Not lobjResponseXml Is Nothing Then
                        Dim lstrSuccess As String

                        lstrSuccess = lobjResponseXml.SelectSingleNode("Reply/Success").InnerText
                        ' Only a Success text equal to "false", in any letter case, counts as
                        ' failure; any other value is accepted. When an ERROR element exists, the
                        ' first one's text becomes the exception message. These exceptions are
                        ' thrown inside the Try, so the general catch rewraps them as SPFException
                        ' 16121.
                        If lstrSuccess.ToUpper() = "FALSE" Then
                            If lobjResponseXml.GetElementsByTagName("ERROR").Count > 0 Then
                                Dim lobjInnerException As New Exception("File upload failed.")
                                Throw New Exception(lobjResponseXml.GetElementsByTagName("ERROR").Item(0).InnerText.ToString(), lobjInnerException)
                            Else
                                Throw New Exception("File upload failed.")
                            End If
                        End If
                    End If

                    ' Close the response.
                    lobjWebResponse.Close()

                    Tracing.Info(Diagnostics.TracingTypes.Core, "File upload completed")
                End Using
            End Using

            lobjRequest = Nothing
        Catch lobjWebError As System.Net.WebException
            ' Web failures are split by message text. A "(404) Not Found" response becomes
            ' SPFException 16104 naming the lowercased URL; everything else becomes SPFException
            ' 16121 with the WebException status.
            Dim lobjError As Net.WebExceptionStatus = lobjWebError.Status

            Tracing.Info(Diagnostics.TracingTypes.Core, "UploadFile: Failed to upload file to server. Web Exception Status: " & lobjError.ToString())
            Tracing.[Error](Diagnostics.TracingTypes.Core, lobjWebError)

            If lobjWebError.Message.Contains("(404) Not Found") Then
                Tracing.Warning(Diagnostics.TracingTypes.Core, "No File Service available at specified address: " & mstrTargetURL.ToLower())
                Dim lobjNewEx As New Exception("File upload failed.", lobjWebError)
                Throw New SPFException(16104, 2243, New String() {mstrTargetURL.ToLower(), "Web Exception Status: " & lobjError.ToString()}, lobjNewEx)
            Else
                Throw New SPFException(16121, 2246, New String() {"Web Exception Status: " & lobjError.ToString()}, lobjWebError)
            End If
        Catch lobjEx As Exception
            Tracing.Info(Diagnostics.TracingTypes.Core, "UploadFile: Failed to upload file to server")
            Tracing.[Error](Diagnostics.TracingTypes.Core, lobjEx)
            Throw New SPFException(16121, 2246, lobjEx)
        Finally
            ' Remove the temp file.
            If Not String.IsNullOrEmpty(lstrCompressedFile) Then
                ' Runs after success and failure alike. It is skipped when the failure came before
                ' compression, since the path is then still empty.
                Dim lobjFileInfo As New FileInfo(lstrCompressedFile)

                ' Remove the files read only attribue.
                If lobjFileInfo.Exists AndAlso lobjFileInfo.IsReadOnly Then
                    ' A read-only attribute would make the recursive directory delete fail, so it
                    ' is cleared first.
                    File.SetAttributes(lstrCompressedFile, FileAttributes.Normal)
                End If

                '' clean up
                Dim lobjDirInfo As New System.IO.DirectoryInfo(lobjFileInfo.DirectoryName)

                ' Remove the directory.
                If lobjDirInfo.Exists Then
                    ' The whole folder holding the compressed file is removed recursively,
                    ' including anything else placed there.
                    lobjDirInfo.Delete(True)
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends one compressed file through a streamed WCF net.tcp channel built here for this call
    ''' alone. The channel uses transport security, every reader quota and buffer raised to the
    ''' maximum, 5-minute open and close timeouts, and 10-hour send and receive timeouts. Unlike the
    ''' HTTP path, it sends the file's full local path as FileName instead of the queued target
    ''' name, ignores Timeout, and rethrows failures unwrapped.
    ''' </summary>
    Private Sub UploadFileUsingNetTcp(ByVal pobjFileAndTargetName As FileInfoAndTargetName)

        Dim lobjFile As FileInfo = pobjFileAndTargetName.FileInfo

        If lobjFile Is Nothing Then Throw New NullReferenceException("File info is not found")
        If Not lobjFile.Exists Then Throw New IO.FileNotFoundException("File doesn't exist")

        ' Compress the file
        Dim lstrCompressedFile As String = ""
        Dim lobjBELVATECFileService As Common.FileService.Contracts.ISPFFileService = Nothing
        Dim lobjChannelFact As ServiceModel.ChannelFactory(Of Common.FileService.Contracts.ISPFFileService) = Nothing

        Try
            lstrCompressedFile = FileUtilities.CompressFileToTempDir(lobjFile.FullName)

            Dim lobjBinding As New ServiceModel.NetTcpBinding()
            lobjBinding.TransferMode = ServiceModel.TransferMode.Streamed
            lobjBinding.MaxBufferPoolSize = Integer.MaxValue
            lobjBinding.MaxBufferSize = Integer.MaxValue
            lobjBinding.MaxReceivedMessageSize = Long.MaxValue
            lobjBinding.OpenTimeout = New TimeSpan(0, 5, 0)
            lobjBinding.CloseTimeout = New TimeSpan(0, 5, 0)
            lobjBinding.ReceiveTimeout = New TimeSpan(10, 0, 0)
            lobjBinding.SendTimeout = New TimeSpan(10, 0, 0)
            With lobjBinding
                .ReaderQuotas.MaxDepth = Integer.MaxValue
                .ReaderQuotas.MaxStringContentLength = Integer.MaxValue
                .ReaderQuotas.MaxArrayLength = Integer.MaxValue
                .ReaderQuotas.MaxBytesPerRead = Integer.MaxValue
                .ReaderQuotas.MaxNameTableCharCount = Integer.MaxValue
                .Security.Mode = ServiceModel.SecurityMode.Transport
            End With

            lobjChannelFact = New ServiceModel.ChannelFactory(Of Common.FileService.Contracts.ISPFFileService)(lobjBinding)

            lobjChannelFact.Open()

            ' The factory is opened before the channel is created; the address is the net.tcp URL
            ' built in StartTransaction.
            lobjBELVATECFileService = lobjChannelFact.CreateChannel(New System.ServiceModel.EndpointAddress(New System.Uri(Me.mstrTargetURL)))

            ' Get the response and then get the reply.
            Dim lobjResponse As Common.FileService.Contracts.UploadFileResponse = Nothing

            Using lobjFileStream As IO.FileStream = IO.File.OpenRead(lstrCompressedFile)
                Dim lobjFileRequest As New Common.FileService.Contracts.UploadFileRequest
                lobjFileRequest.FileName = lobjFile.FullName
                lobjFileRequest.FileData = lobjFileStream
                lobjFileRequest.SessionID = mstrSessionID

                ' The file stream has to stay open until the service call returns, since a
                ' streamed transfer reads it while sending; the Using closes it right after.
                lobjResponse = lobjBELVATECFileService.UploadFile(lobjFileRequest)
            End Using

            If lobjResponse Is Nothing Then
                Throw New Exception("File upload failed.")
            End If

            ' Exit Try skips the Catch but still runs the Finally cleanup.
            If lobjResponse.FileUploaded Then
                Exit Try
            Else
                Throw New Exception(lobjResponse.ErrorMsg, New Exception("File upload failed."))
            End If

        Catch ex As Exception
            ' On failure the channel is aborted rather than closed, and the original exception is
            ' rethrown with its stack intact.
            Tracing.Error(Diagnostics.TracingTypes.RemoteServices, "File upload failed with the message ", ex)
            If Not lobjBELVATECFileService Is Nothing Then DirectCast(lobjBELVATECFileService, ServiceModel.ICommunicationObject).Abort()

            Throw
        Finally
            ' Close is called in every case, including after an Abort in the catch; the factory is
            ' closed afterwards.
            If Not lobjBELVATECFileService Is Nothing Then
                DirectCast(lobjBELVATECFileService, ServiceModel.ICommunicationObject).Close()
            End If

            If Not lobjChannelFact Is Nothing Then
                lobjChannelFact.Close()
                lobjChannelFact = Nothing
            End If

            lobjBELVATECFileService = Nothing

            ' Remove the temp file.
            If Not String.IsNullOrWhiteSpace(lstrCompressedFile) Then
                ' This is the same temporary-folder cleanup as the HTTP path, here also guarded
                ' against a whitespace-only path.
                Dim lobjFileInfo As New FileInfo(lstrCompressedFile)

                ' Remove the files read only attribue.
                If lobjFileInfo.Exists AndAlso lobjFileInfo.IsReadOnly Then
                    File.SetAttributes(lstrCompressedFile, FileAttributes.Normal)
                End If

                '' clean up
                Dim lobjDirInfo As New System.IO.DirectoryInfo(lobjFileInfo.DirectoryName)

                ' Remove the directory.
                If lobjDirInfo.Exists Then
                    lobjDirInfo.Delete(True)
                End If

            End If

        End Try

    End Sub

End Class
End Namespace
