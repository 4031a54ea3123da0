' Shows a Windows Forms save-file dialog set up from the base class's Directory, FileName, Filter
' and DefaultExt, then stores the chosen name in FileName and returns the dialog result. Being a
' non-shared MEF export, each import gets separate settings.
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.OSDialogs.Interfaces
Imports System.Windows.Forms
Imports System.ComponentModel.Composition

Namespace Dialogs.OSDialogs.Services

    ''' <summary>
    ''' Export attribute
    ''' When the ISPESaveDialogService is requested, this concrete class is exported
    ''' </summary>

    <Export(GetType(ISPESaveDialogService))>
    <PartCreationPolicy(CreationPolicy.NonShared)>
    Public Class SPESaveDialogService
        Inherits SPEBaseDialogService
        Implements ISPESaveDialogService

#Region "Methods"

        ''' <summary>
        ''' brings up the SaveFileDialog
        ''' </summary>
        Public Overrides Function Browse() As DialogResult Implements ISPEBaseDialogService.Browse
            Using objSaveFileDialog As New SaveFileDialog
                With objSaveFileDialog
                    .InitialDirectory = Me.Directory
                    .FileName = Me.FileName
                    .Filter = Me.Filter
                    .DefaultExt = Me.DefaultExt
                    Browse = .ShowDialog()
                    ' Only FileName is copied back, and this happens regardless of the result, so
                    ' callers should check for DialogResult.OK first.
                    Me.FileName = .FileName()
                End With
            End Using
        End Function

#End Region

    End Class

End Namespace
