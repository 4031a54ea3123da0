' Builds region presenters for any view and view model pair, as a MEF part that is created anew
' for each import. The region manager, region manager helper and service locator come in as lazy
' imports. Each one is resolved the first time its property is read. Create passes the manager and
' helper to the presenter straight away. The view and view model are wrapped in Lazy objects that
' ask the service locator for an instance only when they are first evaluated.
Imports System.Windows.Controls
Imports System.ComponentModel.Composition
Imports Microsoft.Practices.ServiceLocation
Imports Microsoft.Practices.Prism.Regions
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Classes
Imports Pelrenor.SPECP.Client.Infrastructure.Presenters.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Presenters.Classes
Imports Pelrenor.SPECP.Client.Infrastructure.Regions

Namespace Presenters
    <PartCreationPolicy(CreationPolicy.NonShared), Export(GetType(ISPERegionPresenterFactory))>
    Public Class SPERegionPresenterFactory
        Implements Interfaces.ISPERegionPresenterFactory

#Region "Imports"
        ''' <summary>
        ''' Lazy imports delay resolving these services until the matching property below is first
        ''' read.
        ''' </summary>
        <Import(GetType(IRegionManager))>
        Private mobjRegionManager As Lazy(Of IRegionManager)

        <Import(GetType(ISPERegionManagerHelper))>
        Private mobjSPERegionManagerHelper As Lazy(Of ISPERegionManagerHelper)

        <Import(GetType(IServiceLocator))>
        Private mobjServiceLocator As Lazy(Of IServiceLocator)
#End Region

#Region "Properties"
        ''' <summary>
        ''' Gets the IRegionManager instance
        ''' </summary>
        Protected ReadOnly Property RegionManager As IRegionManager
            Get
                Return Me.mobjRegionManager.Value
            End Get
        End Property

        ''' <summary>
        ''' Gets the ISPERegionManagerHelper instance
        ''' </summary>
        Protected ReadOnly Property RegionManagerHelper As ISPERegionManagerHelper
            Get
                Return Me.mobjSPERegionManagerHelper.Value
            End Get
        End Property

        ''' <summary>
        ''' Gets the IServiceLocator instance
        ''' </summary>
        Protected ReadOnly Property ServiceLocator As IServiceLocator
            Get
                Return Me.mobjServiceLocator.Value
            End Get
        End Property

#End Region

#Region "Constructors"

#End Region

#Region "Methods"

#End Region

#Region "ISPERegionPresenterFactory Members"
        ''' <summary>
        ''' Creates a new instance of an ISPEPresenter with a ViewModel of type IViewModelType and a View of type ViewType
        ''' </summary>
        ''' <typeparam name="ViewType">View type</typeparam>
        ''' <typeparam name="IViewModelType">IViewModel interface type</typeparam>
        Public Function Create(Of ViewType As UserControl, IViewModelType)() As Interfaces.ISPERegionPresenter(Of ViewType, IViewModelType) Implements Interfaces.ISPERegionPresenterFactory.Create
            ' These lambdas read Me.ServiceLocator only when the Lazy is evaluated, not when
            ' Create runs. Each presenter gets whatever instance the locator returns at that
            ' point.
            Dim mobjView As New Lazy(Of ViewType)(Function() Me.ServiceLocator.GetInstance(Of ViewType)())
            Dim mobjViewModel As New Lazy(Of IViewModelType)(Function() Me.ServiceLocator.GetInstance(Of IViewModelType)())

            ' Reading RegionManager and RegionManagerHelper here resolves those two lazy imports
            ' now, unlike the view and view model, which stay deferred.
            Return New SPERegionPresenter(Of ViewType, IViewModelType)(Me.RegionManager, Me.RegionManagerHelper, mobjView, mobjViewModel)
        End Function

#End Region
    End Class
End Namespace
