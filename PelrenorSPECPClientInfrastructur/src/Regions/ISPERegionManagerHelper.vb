' Helper over Prism's IRegionManager for removing views from regions and for invoking navigation
' callbacks and the active flag on views and view models. Views and view models are passed as
' Object, so any type can be handed in, and the two Boolean functions report whether navigation
' may go ahead.
Imports Microsoft.Practices.Prism.Regions

Namespace Regions
    Public Interface ISPERegionManagerHelper

        ReadOnly Property RegionManager As IRegionManager

#Region "Methods"
        Function CallConfirmNavigationRequestOnViewModel(pobjViewModel As Object) As Boolean
        Function CanPerformNavigation() As Boolean
        Sub RemoveAllViewsFromRegion(pstrRegionName As String)
        Sub RemoveViewFromRegion(pstrRegionName As String, pobjView As Object)
        Sub RemoveViewFromRegion(pobjRegion As IRegion, pobjView As Object)
        Sub CallOnNavigatedToOnViewModel(pobjViewModel As Object)
        Sub CallOnNavigatedFromOnViewModel(pobjViewModel As Object)
        Sub CallOnNavigatedFromOnView(pobjView As Object)
        Sub SetIsActiveOnViewModel(pobjViewModel As Object, pblnIsActive As Boolean)
#End Region

    End Interface
End Namespace
