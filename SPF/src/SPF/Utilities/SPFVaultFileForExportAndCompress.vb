' Holds one vault file's data for an export-and-compress run, and copies or downloads that file.
' The path setters turn a relative path into a server path through HttpContext.Current, so a
' relative value can only be set while a web request is active. LocalFilePath should be set before
' IsCompressed, ExistsLocally or CopyTo are read or called, because each of them works on that
' path every time it runs. CopyTo either expands or copies the local file to a target. Download
' hands a local path or a URL to FileUtilities.DownloadFile.
Imports System.IO
Imports SPF.Common
Imports SPF.Diagnostics

Namespace SPF.Utilities
    ''' <summary>
    ''' Object to contain data for a file to be copied
    ''' </summary>
    Public Class SPFVaultFileForExportAndCompress
        'Vault file path
        Public Property VaultFileName As String
        Public Property OriginalFileName As String
        Public Property ViewInd As Boolean
        Public Property EditInd As Boolean
        Public Property OBID As String

        Public Property FileDownloadURL As String

        'Target location for the file
        Public Property FileLocalName As String
        Public Property Successful As Boolean

        'fileserver location to download the file to
        Private mstrDownloadPath As String
        ''' <summary>
        ''' A rooted value is stored as given; a relative one such as "~/temp" is resolved with
        ''' Server.MapPath. The no-argument Download writes to this path.
        ''' </summary>
        Public Property FileDownloadToPath() As String
            Get
                Return Me.mstrDownloadPath
            End Get
            Set(ByVal value As String)
                If (Path.IsPathRooted(value) = False) Then
                    Me.mstrDownloadPath = System.Web.HttpContext.Current.Server.MapPath(value)
                Else
                    Me.mstrDownloadPath = value
                End If
            End Set
        End Property

        'local file location of file to be downloaded
        Private mstrLocalFilePath As String
        ''' <summary>
        ''' Same mapping rule as FileDownloadToPath. IsCompressed, ExistsLocally, CopyTo and
        ''' Download all read this path.
        ''' </summary>
        Public Property LocalFilePath() As String
            Get
                Return Me.mstrLocalFilePath
            End Get
            Set(ByVal value As String)
                If (Path.IsPathRooted(value) = False) Then
                    Me.mstrLocalFilePath = System.Web.HttpContext.Current.Server.MapPath(value)
                Else
                    Me.mstrLocalFilePath = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Not cached: FileUtilities checks the file at LocalFilePath on every read, so the answer
        ''' follows the file on disk.
        ''' </summary>
        Public ReadOnly Property IsCompressed As Boolean
            Get
                Return FileUtilities.IsFileCompressed(Me.LocalFilePath)
            End Get
        End Property

        Public ReadOnly Property ExistsLocally As Boolean
            Get
                Return File.Exists(Me.LocalFilePath)
            End Get
        End Property

        ''' <summary>
        ''' move the file from it's current location to the given location
        ''' </summary>
        ''' <param name="pstrTargetLocation">location to move file to</param>
        ''' <returns>success</returns>
        Public Function CopyTo(ByVal pstrTargetLocation As String) As Boolean
            ' A compressed source is expanded straight into the target instead of being copied
            ' byte for byte.
            If Me.IsCompressed Then
                Try
                    Tracing.Info(TracingTypes.General, "Calling DecompressFile() for source file " & Me.LocalFilePath & " to be copied to target location " & pstrTargetLocation)
                    FileUtilities.DeCompressFile(Me.LocalFilePath, pstrTargetLocation, False)
                Catch ex As Exception
                    Tracing.Info(TracingTypes.General, "Decompression failed for : " & Me.LocalFilePath)
                    ' After the source path is logged, any decompression error is rethrown as an
                    ' SPFException that wraps the original exception.
                    Throw New SPFException(6771, 1859, ex)
                End Try
            Else
                Dim fiTarget As New FileInfo(pstrTargetLocation)
                ' File.Copy does not create folders, so a missing target directory is created
                ' first.
                If Directory.Exists(fiTarget.Directory.FullName) = False Then
                    Tracing.Info(TracingTypes.General, "Creating Directory: " + fiTarget.Directory.FullName)
                    Directory.CreateDirectory(fiTarget.Directory.FullName)
                End If
                Tracing.Info(TracingTypes.General, "Copying file from " & Me.LocalFilePath & " to target location " & pstrTargetLocation)
                ' The overwrite flag is True, so a file already at the target is replaced rather
                ' than raising an error.
                File.Copy(Me.LocalFilePath, pstrTargetLocation, True)
            End If

            ' Success is judged only by whether a file exists at the target afterwards; its
            ' content is not compared with the source.
            Return File.Exists(pstrTargetLocation)
        End Function

        ''' <summary>
        ''' Download the file to the given target location
        ''' </summary>
        ''' <param name="pstrTargetLocation">if not provided then the FileDownloadToPath value is used.</param>
        Public Sub Download(ByVal pstrTargetLocation As String)
            Dim strSource As String = ""

            ' A local file is preferred over the URL, so the URL is used only when LocalFilePath
            ' is Nothing or empty.
            If Me.LocalFilePath Is Nothing OrElse Me.LocalFilePath = "" Then
                strSource = Me.FileDownloadURL
            Else
                strSource = Me.LocalFilePath
            End If

            'use the download path if no target location is given
            If pstrTargetLocation = "" Then
                ' In VB, Nothing = "" is True, so both an empty string and Nothing fall back to
                ' FileDownloadToPath.
                pstrTargetLocation = Me.FileDownloadToPath
            End If

            Tracing.Info(TracingTypes.General, "Calling DownloadFile() to download file from " & strSource & " to target location " & pstrTargetLocation)

            FileUtilities.DownloadFile(strSource, pstrTargetLocation)
        End Sub

        ''' <summary>
        ''' Passes String.Empty, so the target becomes FileDownloadToPath.
        ''' </summary>
        Public Sub Download()
            Download(String.Empty)
        End Sub

    End Class
End Namespace
