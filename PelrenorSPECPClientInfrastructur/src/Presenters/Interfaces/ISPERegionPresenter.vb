' Region presenter for UserControl views. It shows the view in a named region, optionally under a
' view ID, removes it again, and reports through CanPerformNavigation whether navigation may
' proceed.
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Microsoft.Practices.Prism.Regions
Imports System.Windows.Controls

Namespace Presenters.Interfaces
    Public Interface ISPERegionPresenter(Of ViewType As UserControl, IViewModel)
        Inherits ISPEPresenterBase(Of ViewType, IViewModel)

#Region "Methods"
        Overloads Sub ShowInRegion(pstrRegionName As String)
        Overloads Sub ShowInRegion(pstrRegionName As String, pstrViewID As String)
        Sub RemoveFromRegion(pstrRegionName As String)
        Function CanPerformNavigation() As Boolean
#End Region

    End Interface
End Namespace
