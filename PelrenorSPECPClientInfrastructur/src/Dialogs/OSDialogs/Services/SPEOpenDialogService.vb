Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.OSDialogs.Interfaces
Imports System.Windows.Forms
Imports System.ComponentModel.Composition

Namespace Dialogs.OSDialogs.Services

    ''' <summary>
    ''' Export attribute
    ''' When the ISPEOpenDialogService is requested, this concrete class is exported
    ''' </summary>
    ''' 
    <Export(GetType(ISPEOpenDialogService))>
    <PartCreationPolicy(CreationPolicy.NonShared)>
    Public Class SPEOpenDialogService
        Inherits SPEBaseDialogService
        Implements ISPEOpenDialogService

#Region "Fields"

        ''' <summary>
        ''' Multi-select is off by default, so FileNames holds at most one entry unless a caller
        ''' turns it on first.
        ''' </summary>
        Private mblnAllowMultiSelect As Boolean = False
        ''' <summary>
        ''' Stays Nothing until the first Browse.
        ''' </summary>
        Private mstrFileNames() As String

#End Region

#Region "Properties"
        ''' <summary>
        ''' Gets or sets the AllowMultiSelect
        ''' </summary>
        ''' <value>Gets or sets AllowMultiSelect</value>
        ''' <returns>Gets AllowMultiSelect</returns>
        Public Property AllowMultiSelect As Boolean Implements ISPEOpenDialogService.AllowMultiSelect
            Get
                Return mblnAllowMultiSelect
            End Get
            Set(ByVal mblnAllowMultiSelect As Boolean)
                ' The Me prefix is required because the parameter hides the field.
                Me.mblnAllowMultiSelect = mblnAllowMultiSelect
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the FileNames
        ''' </summary>
        ''' <value>Gets or sets the FileNames</value>
        ''' <returns>Gets the FileNames</returns>
        Public Property FileNames As String() Implements ISPEOpenDialogService.FileNames
            Get
                Return mstrFileNames
            End Get
            Set(ByVal mstrFileNames As String())
                Me.mstrFileNames = mstrFileNames
            End Set
        End Property

#End Region

        ''' <summary>
        ''' brings up the "open file" Dialog Box
        ''' </summary>
        ''' 
        Overrides Function Browse() As DialogResult Implements ISPEOpenDialogService.Browse
            Using objOpenFileDialog As New OpenFileDialog()
                With objOpenFileDialog
                    .InitialDirectory = Me.Directory
                    .FileName = Me.FileName
                    .Filter = Me.Filter
                    .DefaultExt = Me.DefaultExt
                    .Multiselect = Me.AllowMultiSelect

                    ' Blocks until the user closes the dialog. No owner window is passed.
                    Browse = .ShowDialog()
                    ' Both names are copied back even on Cancel. Check the returned DialogResult
                    ' before using them.
                    Me.FileName = .FileName()
                    Me.FileNames = .FileNames()
                End With
            End Using
        End Function

    End Class
End Namespace
