' Puts a view into a named Prism region and links it to its view model. The constructor passes the
' region manager, the helper and the lazy view and view model on to the base class, which exposes
' them as RegionManager, RegionManagerHelper, View and ViewModel. ShowInRegion sets the view model
' as the view's DataContext. It then registers the view under a name built from the view model's
' contract name and leaves the view inactive. If the view model implements INavigationAware, it
' also requests navigation to that same name. Checking whether navigation is allowed and removing
' the view are both handed to the region manager helper.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Primitives
Imports Microsoft.Practices.ServiceLocation
Imports Microsoft.Practices.Prism.Regions
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Classes
Imports Pelrenor.SPECP.Client.Infrastructure.Presenters.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Regions

Namespace Presenters.Classes
    Public Class SPERegionPresenter(Of ViewType As UserControl, IViewModelType)
        Inherits SPEPresenterBase(Of ViewType, IViewModelType)
        Implements ISPERegionPresenter(Of ViewType, IViewModelType)

#Region "Constructor"
        Public Sub New(
            pobjRegionManager As IRegionManager,
            pobjRegionManagerHelper As ISPERegionManagerHelper,
            pobjView As Lazy(Of ViewType),
            pobjViewModel As Lazy(Of IViewModelType))

            MyBase.New(pobjRegionManager, pobjRegionManagerHelper, pobjView, pobjViewModel)
        End Sub
#End Region

#Region "Interface"
        ''' <summary>
        ''' Determines if the current presenter can perform navigations
        ''' </summary>
        Public Function CanPerformNavigation() As Boolean Implements ISPERegionPresenter(Of ViewType, IViewModelType).CanPerformNavigation
            Return RegionManagerHelper.CanPerformNavigation()
        End Function

        ''' <summary>
        ''' Shows the View in the specified Region
        ''' </summary>
        ''' <param name="pstrRegionName">The region name we want to show the current View</param>
        Public Sub ShowInRegion(pstrRegionName As String) Implements ISPERegionPresenter(Of ViewType, IViewModelType).ShowInRegion
            ' With an empty ID, the registered view name is just the view model's contract name,
            ' so only one such view can be told apart per region.
            ShowInRegion(pstrRegionName, String.Empty)
        End Sub

        ''' <summary>
        ''' Shows the View in the specified Region
        ''' </summary>
        ''' <param name="pstrRegionName">The region name we want to show the current View</param>
        ''' <param name="pstrViewID"></param>
        Public Sub ShowInRegion(pstrRegionName As String, pstrViewID As String) Implements ISPERegionPresenter(Of ViewType, IViewModelType).ShowInRegion

            ' An empty region name is rejected too, and it raises the same ArgumentNullException
            ' as Nothing does.
            If (String.IsNullOrEmpty(pstrRegionName)) Then
                Throw New ArgumentNullException("pstrRegionName")
            End If

            ' If the view or view model is Nothing, nothing happens. If the region is unknown,
            ' only the DataContext is set and the view is never added.
            If View IsNot Nothing AndAlso ViewModel IsNot Nothing Then
                DirectCast(View, FrameworkElement).DataContext = ViewModel

                Dim mstrViewName As String
                If RegionManager IsNot Nothing AndAlso RegionManager.Regions.ContainsRegionWithName(pstrRegionName) Then
                    ' For example, a contract name of "Ns.IOrderViewModel" with ID "2" gives
                    ' "Ns.IOrderViewModel2". The same string becomes the navigation URI below, so
                    ' navigation targets this exact registration.
                    mstrViewName = AttributedModelServices.GetContractName(GetType(IViewModelType)) & pstrViewID

                    RegionManager.Regions(pstrRegionName).Add(View, mstrViewName)
                    ' Deactivating right after Add means adding the view does not on its own leave
                    ' it active in the region.
                    RegionManager.Regions(pstrRegionName).Deactivate(View)

                    Dim mobjViewModelAsINavAware = TryCast(ViewModel, INavigationAware)

                    If mobjViewModelAsINavAware IsNot Nothing Then
                        ' Only INavigationAware view models trigger a navigation request. Other
                        ' views stay in the region but inactive.
                        RegionManager.RequestNavigate(pstrRegionName, New Uri(mstrViewName, UriKind.RelativeOrAbsolute),
                                                      Sub(x)
                                                          ' A failed navigation is rethrown from the callback
                                                          ' instead of being silently dropped.
                                                          If x IsNot Nothing AndAlso x.Error IsNot Nothing Then
                                                              Throw x.Error
                                                          End If
                                                      End Sub)
                    End If

                End If
            End If

        End Sub

        Public Sub RemoveFromRegion(pstrRegionName As String) Implements ISPERegionPresenter(Of ViewType, IViewModelType).RemoveFromRegion
            RegionManagerHelper.RemoveViewFromRegion(pstrRegionName, View)
        End Sub
#End Region

    End Class
End Namespace
