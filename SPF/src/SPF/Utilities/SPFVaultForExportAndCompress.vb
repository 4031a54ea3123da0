Imports System.IO
Imports SPF.Common

Namespace SPF.Utilities
    ''' <summary>
    ''' Settings for one vault and the files to export from it. FilesToBeCopied is Nothing until a
    ''' list is assigned.
    ''' </summary>
    Public Class SPFVaultForExportAndCompress
        'Name of the vault
        Public Property VaultName As String
        ' Host file server name
        Public Property HostName As String
        ' Secure access path
        Public Property FileServiceFolder As String
        'Is the server access secured by SSL?
        Public Property IsSecure As Boolean
        'Is this application running on the same server as the file services, use static path over URL calls
        Public Property IsLocalHost As Boolean
        'Limit to the amount of files to be copied from this Vault
        Public Property VaultFileLimit As Integer
        ' Should the copy process overwrite a file or create a new file?
        Public Property OverwriteAllowed As Boolean
        ' Number of subdirectories located beneath the Vault
        Public Property VaultSubDirectoryCount As Integer
        ' Name of the subdirectory
        Public Property VaultSubDirectoryName As String
        ' Collection of files to be downloaded from the FileURL and copied to the destination path
        Public Property FilesToBeCopied As System.Collections.Generic.List(Of SPFVaultFileForExportAndCompress)

        ' Local directory located below the entire subdirectory location containing all the files
        Private mstrVaultLocalPath As String
        ''' <summary>
        ''' A relative value is mapped through the current HTTP request and needs one to exist. A
        ''' rooted value is stored as given.
        ''' </summary>
        Public Property VaultLocalPath() As String
            Get
                Return Me.mstrVaultLocalPath
            End Get
            Set(ByVal value As String)
                If (Path.IsPathRooted(value) = False) Then
                    Me.mstrVaultLocalPath = System.Web.HttpContext.Current.Server.MapPath(value)
                Else
                    Me.mstrVaultLocalPath = value
                End If
            End Set
        End Property

    End Class
End Namespace
