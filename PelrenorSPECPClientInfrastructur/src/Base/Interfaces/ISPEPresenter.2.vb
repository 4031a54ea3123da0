' Presenter contract over a view type and a view-model type: it returns the view model and adds
' the view to a named region, optionally with a given view model, a view ID, or both.
Namespace Base.Interfaces
    Public Interface ISPEPresenter(Of ViewType, IViewModel)
        Function GetViewModelInstance() As IViewModel
        Sub AddViewToRegion(pstrRegionName As String)
        Sub AddViewToRegion(pstrRegionName As String, pstrViewID As String)
        Sub AddViewToRegion(pstrRegionName As String, pobjIViewModel As IViewModel)
        Sub AddViewToRegion(pstrRegionName As String, pobjIViewModel As IViewModel, pstrViewID As String)
    End Interface
End Namespace
