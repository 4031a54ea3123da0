' Wraps Prism region and navigation interfaces so callers can drive the navigation lifecycle
' without knowing whether a view or view model opts in. Each Call and Set method casts its
' argument with TryCast and does nothing for null or non-implementing objects.
' CanPerformNavigation polls the data context of every active view for confirmation and stops at
' the first refusal. Removal funnels into RemoveViewFromRegion(IRegion, Object), which notifies
' the view and view model and deactivates the view model before taking the view out of the region.
' All methods share one lazily imported region manager.
Imports System.ComponentModel.Composition
Imports System.Linq
Imports System.Windows

Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Microsoft.Practices.Prism
Imports Microsoft.Practices.Prism.Regions

Namespace Regions
    '''<summary>
    '''Implements <see cref="ISPERegionManagerHelper" /> for SPECP specific requirements.
    '''</summary>
    <Export(GetType(ISPERegionManagerHelper))>
    Public Class SPERegionManagerHelper
        Implements ISPERegionManagerHelper

#Region "Member attributes"

        <Import(GetType(IRegionManager))>
        Private mobjRegionManager As Lazy(Of IRegionManager)

#End Region ' Member attributes

#Region "Public Properties"

        Public ReadOnly Property RegionManager As IRegionManager Implements ISPERegionManagerHelper.RegionManager
            Get
                Return mobjRegionManager.Value
            End Get
        End Property

#End Region ' Public Properties

#Region "Public Methods"

        ''' <see cref="ISPERegionManagerHelper.CanPerformNavigation" />
        Public Function CanPerformNavigation() As Boolean Implements ISPERegionManagerHelper.CanPerformNavigation
            ' Starts as True, so having no regions, no active views, or no data context
            ' implementing IConfirmNavigationRequest all mean navigation is allowed.
            Dim blnCanPerfomNavigation As Boolean = True

            If Not Me.RegionManager.Regions Is Nothing Then
                ' ToList snapshots the regions and views, so a confirmation handler that adds or
                ' removes regions or views does not break the enumeration.
                For Each objRegion As IRegion In Me.RegionManager.Regions.ToList
                    If objRegion.ActiveViews.Count > 0 Then
                        For Each objView As Object In objRegion.ActiveViews.ToList
                            Dim objControl As FrameworkElement = TryCast(objView, FrameworkElement)
                            If Not objControl Is Nothing Then
                                Dim objConfirmNavigation As IConfirmNavigationRequest = TryCast(objControl.DataContext, IConfirmNavigationRequest)
                                ' A view that is not a FrameworkElement is skipped, and a
                                ' DataContext not implementing the interface arrives here as
                                ' Nothing, which yields True. Example: two regions hold active
                                ' views A and B, and A's view model refuses. The inner loop exits
                                ' at A, the outer check then exits too, and B is never asked.
                                blnCanPerfomNavigation = CallConfirmNavigationRequestOnViewModel(objConfirmNavigation)
                                If Not blnCanPerfomNavigation Then
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    If Not blnCanPerfomNavigation Then
                        Exit For
                    End If
                Next
            End If

            Return blnCanPerfomNavigation
        End Function

        ''' <see cref="ISPERegionManagerHelper.RemoveAllViewsFromRegion"/>
        Public Sub RemoveAllViewsFromRegion(pstrRegionName As String) Implements ISPERegionManagerHelper.RemoveAllViewsFromRegion
            Dim objRegion As IRegion

            ' An unknown region name is ignored rather than raising. This differs from
            ' RemoveViewFromRegion by name, which rejects a null or empty name first.
            If Me.RegionManager.Regions.ContainsRegionWithName(pstrRegionName) Then
                objRegion = Me.RegionManager.Regions(pstrRegionName)

                If Not objRegion Is Nothing Then
                    ' Iterates a copy because each removal changes Views.
                    For Each objView In objRegion.Views.ToList
                        Me.RemoveViewFromRegion(objRegion, objView)
                    Next
                End If
            End If
        End Sub

        ''' <see cref="ISPERegionManagerHelper.RemoveViewFromRegion"/>
        Public Sub RemoveViewFromRegion(pstrRegionName As String, pobjView As Object) Implements ISPERegionManagerHelper.RemoveViewFromRegion
            Dim objRegion As IRegion

            ' An empty name also throws ArgumentNullException, because IsNullOrEmpty covers both
            ' cases.
            If String.IsNullOrEmpty(pstrRegionName) Then
                Throw New ArgumentNullException(NameOf(pstrRegionName))
            End If

            If Me.RegionManager.Regions.ContainsRegionWithName(pstrRegionName) Then
                objRegion = Me.RegionManager.Regions(pstrRegionName)

                If Not objRegion Is Nothing Then
                    ' A view that is not in the region is ignored, so a second call for the same
                    ' view has no effect.
                    If objRegion.Views.Contains(pobjView) Then
                        Me.RemoveViewFromRegion(objRegion, pobjView)
                    End If
                End If
            End If
        End Sub

        ''' <see cref="ISPERegionManagerHelper.RemoveViewFromRegion"/>
        Public Sub RemoveViewFromRegion(pobjRegion As IRegion, pobjView As Object) Implements ISPERegionManagerHelper.RemoveViewFromRegion
            Dim objView As FrameworkElement = TryCast(pobjView, FrameworkElement)
            Dim objItemsControlViewModel As ISPEItemsControlViewModel

            If pobjRegion Is Nothing Then
                Throw New ArgumentNullException(NameOf(pobjRegion))
            End If

            If pobjView Is Nothing Then
                Throw New ArgumentNullException(NameOf(pobjView))
            End If

            ' Lifecycle calls run only when the view is a FrameworkElement, in this order: the
            ' view's OnNavigatedFrom, then its data context's OnNavigatedFrom, then IsActive set
            ' to False. Any other view object is removed without these calls.
            If Not objView Is Nothing Then
                Me.CallOnNavigatedFromOnView(pobjView)
                Me.CallOnNavigatedFromOnViewModel(objView.DataContext)
                Me.SetIsActiveOnViewModel(objView.DataContext, False)
                objItemsControlViewModel = TryCast(objView.DataContext, ISPEItemsControlViewModel)
                If Not objItemsControlViewModel Is Nothing Then
                    ' The data context is cleared only for items-control view models; any other
                    ' view model stays attached to the removed view.
                    objView.DataContext = Nothing
                End If
            End If

            ' The view leaves the region only after the notifications above have run.
            pobjRegion.Remove(pobjView)
        End Sub

        ''' <see cref="ISPERegionManagerHelper.CallOnNavigatedToOnViewModel"/>
        Public Sub CallOnNavigatedToOnViewModel(pobjViewModel As Object) Implements ISPERegionManagerHelper.CallOnNavigatedToOnViewModel
            Dim objNavigation As INavigationAware

            If Not pobjViewModel Is Nothing Then
                objNavigation = TryCast(pobjViewModel, INavigationAware)
                If Not objNavigation Is Nothing Then
                    ' Passes Nothing as the NavigationContext, so implementers called through this
                    ' helper receive no context.
                    objNavigation.OnNavigatedTo(Nothing)
                End If
            End If
        End Sub

        ''' <see cref="ISPERegionManagerHelper.CallOnNavigatedFromOnViewModel"/>
        Public Sub CallOnNavigatedFromOnViewModel(pobjViewModel As Object) Implements ISPERegionManagerHelper.CallOnNavigatedFromOnViewModel
            Dim objNavigation As INavigationAware

            If Not pobjViewModel Is Nothing Then
                objNavigation = TryCast(pobjViewModel, INavigationAware)
                If Not objNavigation Is Nothing Then
                    ' Also called with Nothing as context, like OnNavigatedTo above.
                    objNavigation.OnNavigatedFrom(Nothing)
                End If
            End If
        End Sub

        ''' <see cref="ISPERegionManagerHelper.CallOnNavigatedFromOnView"/>
        Public Sub CallOnNavigatedFromOnView(pobjView As Object) Implements ISPERegionManagerHelper.CallOnNavigatedFromOnView
            Dim objNavigation As INavigationAware
            If Not pobjView Is Nothing Then
                objNavigation = TryCast(pobjView, INavigationAware)
                If Not objNavigation Is Nothing Then
                    objNavigation.OnNavigatedFrom(Nothing)
                End If
            End If
        End Sub

        ''' <see cref="ISPERegionManagerHelper.CallConfirmNavigationRequestOnViewModel"/>
        Public Function CallConfirmNavigationRequestOnViewModel(pobjViewModel As Object) As Boolean Implements ISPERegionManagerHelper.CallConfirmNavigationRequestOnViewModel
            Dim objConfirmNavigation As IConfirmNavigationRequest
            Dim blnResult As Boolean = True

            If Not pobjViewModel Is Nothing Then
                objConfirmNavigation = TryCast(pobjViewModel, IConfirmNavigationRequest)
                If Not objConfirmNavigation Is Nothing Then
                    Try
                        ' The result is captured from the callback. If the implementer never
                        ' invokes the callback synchronously, blnResult keeps its initial True.
                        objConfirmNavigation.ConfirmNavigationRequest(Nothing, Sub(pblnCanChange As Boolean) blnResult = pblnCanChange)
                    Catch exc As Exception
                        ' Any exception from the confirmation handler counts as a refusal instead
                        ' of propagating.
                        blnResult = False
                    End Try
                End If
            End If

            ' Null input or an object not implementing IConfirmNavigationRequest returns True.
            Return blnResult
        End Function

        ''' <see cref="ISPERegionManagerHelper.SetIsActiveOnViewModel"/>
        Public Sub SetIsActiveOnViewModel(pobjViewModel As Object, pblnIsActive As Boolean) Implements ISPERegionManagerHelper.SetIsActiveOnViewModel
            Dim objActiveAware As IActiveAware

            If Not pobjViewModel Is Nothing Then
                objActiveAware = TryCast(pobjViewModel, IActiveAware)
                If Not objActiveAware Is Nothing Then
                    ' Objects that do not implement IActiveAware are left untouched.
                    objActiveAware.IsActive = pblnIsActive
                End If
            End If
        End Sub

#End Region ' Public Methods

    End Class ' SPERegionManagerHelper
End Namespace
