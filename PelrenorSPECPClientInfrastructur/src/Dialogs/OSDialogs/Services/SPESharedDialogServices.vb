Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.OSDialogs.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.SPEDialog.Interfaces

Namespace Dialogs.OSDialogs.Services

    ''' <summary>
    ''' One Stop Shop to fetch a ISPESharedDialogServices instance
    ''' Each Service is then used to launch a dialog
    ''' </summary>

    <System.ComponentModel.Composition.Export(GetType(ISPESharedDialogServices))>
    <System.ComponentModel.Composition.PartCreationPolicy(System.ComponentModel.Composition.CreationPolicy.NonShared)>
    Public Class SPESharedDialogServices
        Implements ISPESharedDialogServices

#Region "Fields"

        ''' <summary>
        ''' MEF fills these when this part is composed, and the exporting part is created only on
        ''' the first Value. Each Lazy caches its value, so repeated reads on one instance return
        ''' the same service and its settings. The three file and folder exports shown are
        ''' NonShared, so a new SPESharedDialogServices gets new instances of those.
        ''' </summary>
        <System.ComponentModel.Composition.Import()>
        Private mobjSaveFileService As Lazy(Of ISPESaveDialogService)

        <System.ComponentModel.Composition.Import()>
        Private mobjOpenFileService As Lazy(Of ISPEOpenDialogService)

        <System.ComponentModel.Composition.Import()>
        Private mobjBrowseFolderService As Lazy(Of ISPEBrowseFolderDialogService)

        ''' <summary>
        ''' Composition fails if no export of the imported interface exists.
        ''' </summary>
        <System.ComponentModel.Composition.Import()>
        Private mobjSPEDialogService As Lazy(Of ISPEDialogService)

#End Region

#Region "Properties"

        ''' <summary>
        ''' Returns an instance of a ISPEBrowseFolderDialogService
        ''' </summary>
        Public ReadOnly Property BrowseFolderDialog() As ISPEBrowseFolderDialogService Implements ISPESharedDialogServices.BrowseFolderDialog
            Get
                'ISPEBrowseFolderDialogService interface is exported by SPEBrowseFolderDialogService class: 
                'Since the interface has been imported by that component, it can be retrieved from this part
                Return mobjBrowseFolderService.Value
            End Get
        End Property

        ''' <summary>
        ''' Returns an instance of a ISPEOpenDialogService
        ''' </summary>
        Public ReadOnly Property OpenDialog() As ISPEOpenDialogService Implements ISPESharedDialogServices.OpenDialog
            Get
                'ISPEOpenDialogService interface is exported by SPEOpenDialogService class: 
                'Since the interface has been imported by that component, it can be retrieved from this part
                Return mobjOpenFileService.Value
            End Get
        End Property

        ''' <summary>
        ''' Returns an instance of a ISPESaveDialogService
        ''' </summary>
        Public ReadOnly Property SaveDialog() As ISPESaveDialogService Implements ISPESharedDialogServices.SaveDialog
            Get
                'ISPESaveDialogService interface is exported by SPESaveDialogService class: 
                'Since the interface has been imported by that component, it can be retrieved from this part
                Return mobjSaveFileService.Value
            End Get
        End Property

        ''' <summary>
        ''' Returns an instance of a ISPEDialogService
        ''' </summary>
        Public ReadOnly Property SPEDialog() As ISPEDialogService Implements ISPESharedDialogServices.SPEDialog
            Get
                ' If the class was created with New instead of through MEF, the field is Nothing
                ' and this throws NullReferenceException.
                Return mobjSPEDialogService.Value
            End Get
        End Property

#End Region

    End Class
End Namespace
