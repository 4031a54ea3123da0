' Shows a Windows Forms folder picker seeded from the inherited Directory and copies its selected
' path back into Directory. The non-shared MEF export gives each import its own instance and its
' own state.
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.OSDialogs.Interfaces
Imports System.Windows.Forms
Imports System.ComponentModel.Composition

Namespace Dialogs.OSDialogs.Services

    ''' <summary>
    ''' Browse Folder Dialog Service
    ''' Manages a Browse Folder Dialog
    ''' </summary>

    <Export(GetType(ISPEBrowseFolderDialogService))>
    <PartCreationPolicy(CreationPolicy.NonShared)>
    Public Class SPEBrowseFolderDialogService
        Inherits SPEBaseDialogService
        Implements ISPEBrowseFolderDialogService


#Region "Methods"

        ''' <summary>
        ''' brings up the Browse Folder DialogBox
        ''' </summary>
        Public Overrides Function Browse() As DialogResult Implements ISPEBaseDialogService.Browse
            Using objFolderBrowserDialog As New FolderBrowserDialog
                With objFolderBrowserDialog
                    .SelectedPath = Me.Directory
                    Browse = .ShowDialog()
                    ' The path is copied back whatever the result, so callers should check the
                    ' returned DialogResult before trusting Directory.
                    Me.Directory = .SelectedPath()
                End With
            End Using
        End Function

#End Region

    End Class
End Namespace
