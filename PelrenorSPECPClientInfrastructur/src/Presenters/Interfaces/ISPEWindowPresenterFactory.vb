' Builds a window presenter for a UxtWindow view and a closeable view model; the constraints match
' those required by ISPEWindowPresenter.
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.UI.Presenters.Interfaces
Imports Pelrenor.UX.WPF.Controls

Namespace Presenters.Interfaces
    Public Interface ISPEWindowPresenterFactory

#Region "Methods"
        Function Create(Of V As {UxtWindow},
                            Vm As {ISPECloseableViewModel})() As ISPEWindowPresenter(Of V, Vm)
#End Region

    End Interface
End Namespace
