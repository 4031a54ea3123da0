' Builds window presenters on demand. Create wraps container lookups for the requested view and
' view model types in Lazy instances, so neither is resolved from the service locator until it is
' first read. It passes these, together with the region manager, region helper, application
' settings and image wrapper, into a new SPEWindowPresenter. Before returning the presenter, it
' enables keyboard interop between the hosting forms and the presenter's view. MEF supplies every
' dependency as a Lazy import, and the NonShared policy gives each importer its own factory
' instance.
Imports System.ComponentModel.Composition

Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Regions
Imports Pelrenor.SPECP.Client.Infrastructure.Presenters.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.UI.Presenters.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Wrappers.ImageResource

Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.ServiceLocation

Imports Pelrenor.UX.WPF.Controls

Namespace Presenters.Classes
    ''' <summary>
    ''' Implements MEF powered presenter factory, which is able to retrieve view and viewmodel instances from IoC.
    ''' </summary>
    <Export(GetType(ISPEWindowPresenterFactory))>
    <PartCreationPolicy(CreationPolicy.NonShared)>
    Public Class SPEWindowPresenterFactory
        Implements ISPEWindowPresenterFactory

#Region "Member attributes"

        ''' <summary>
        ''' Imported lazily, so the service locator is resolved only when Create first reads
        ''' ServiceLocator. A Lazy evaluates once, so every view and view model built by this
        ''' factory instance comes from that same locator.
        ''' </summary>
        <Import(GetType(IServiceLocator))>
        Private mobjServiceLocator As Lazy(Of IServiceLocator)

        ''' <summary>
        ''' The same region manager instance is handed to every presenter created here. The
        ''' presenter registers it on its window and listens to its region collection.
        ''' </summary>
        <Import(GetType(IRegionManager))>
        Private mobjRegionManager As Lazy(Of IRegionManager)

        <Import(GetType(ISPERegionManagerHelper))>
        Private mobjRegionManagerHelper As Lazy(Of ISPERegionManagerHelper)

        <Import(GetType(ISPEApplicationSettings))>
        Private mobjApplicationSettings As Lazy(Of ISPEApplicationSettings)

        <Import(GetType(ISPEImageResourceWrapper))>
        Private mobjImageResourceWrapper As Lazy(Of ISPEImageResourceWrapper)

#End Region ' Member attributes

#Region "Properties"

        ''' <summary>
        ''' Each property only unwraps its Lazy import. Reading one before MEF has satisfied the
        ''' imports throws a NullReferenceException, because the field is still Nothing.
        ''' </summary>
        Protected ReadOnly Property ServiceLocator() As IServiceLocator
            Get
                Return mobjServiceLocator.Value
            End Get
        End Property

        Protected ReadOnly Property RegionManager() As IRegionManager
            Get
                Return mobjRegionManager.Value
            End Get
        End Property

        Protected ReadOnly Property RegionManagerHelper() As ISPERegionManagerHelper
            Get
                Return mobjRegionManagerHelper.Value
            End Get
        End Property

        Protected ReadOnly Property ApplicationSettings() As ISPEApplicationSettings
            Get
                Return mobjApplicationSettings.Value
            End Get
        End Property

        Protected ReadOnly Property ImageResourceWrapper() As ISPEImageResourceWrapper
            Get
                Return mobjImageResourceWrapper.Value
            End Get
        End Property

#End Region ' Properties

#Region "Public methods"

        ''' <summary>
        ''' Creates a <see cref="ISPEWindowPresenter{ViewType, IViewModelType}"/> instance.
        ''' </summary>
        ''' <typeparam name="ViewType"><see cref="System.Windows.Window"/> type used as view.</typeparam>
        ''' <typeparam name="IViewModelType"><see cref="ISPECloseableViewModel"/> type used as view model.</typeparam>
        ''' <returns>
        ''' New <see cref="ISPEWindowPresenter{ViewType, IViewModelType}"/> instance.
        ''' </returns>
        Public Function Create(Of ViewType As UxtWindow, IViewModelType As ISPECloseableViewModel)() As ISPEWindowPresenter(Of ViewType, IViewModelType) Implements ISPEWindowPresenterFactory.Create
            ' Get View
            Dim fncView As Lazy(Of ViewType) = New Lazy(Of ViewType)(
                Function() ServiceLocator.GetInstance(Of ViewType)())

            ' Get ViewModel
            Dim fncViewModel As Lazy(Of IViewModelType) = New Lazy(Of IViewModelType)(
                 Function() ServiceLocator.GetInstance(Of IViewModelType)())

            ' Create Presenter
            Dim presenter As ISPEWindowPresenter(Of ViewType, IViewModelType) = _
                New SPEWindowPresenter(Of ViewType, IViewModelType)(RegionManager,
                                                                    RegionManagerHelper,
                                                                    fncView,
                                                                    fncViewModel,
                                                                    ApplicationSettings,
                                                                    ImageResourceWrapper)

            ' Respect host UI change notifications when window is modal (.net 4.5 change)
            ' https://connect.microsoft.com/VisualStudio/feedback/details/787326/wpf-elementhost-keyboard-regression
            System.Windows.Forms.Integration.ElementHost.EnableModelessKeyboardInterop(presenter.View)

            ' The caller receives only the interface. ShowInModalWindow or ShowInModelessWindow on
            ' it wires regions, events and the data context before the window is displayed.
            Return presenter
        End Function

#End Region ' Public methods

    End Class

End Namespace
