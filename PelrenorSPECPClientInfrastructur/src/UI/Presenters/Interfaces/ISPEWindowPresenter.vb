' Window presenter for a UxtWindow view with a closeable view model; the modal call returns
' Nullable(Of Boolean), the same type WPF's Window.ShowDialog returns.
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.UX.WPF.Controls

Namespace UI.Presenters.Interfaces
    Public Interface ISPEWindowPresenter(Of ViewType As {UxtWindow},
                                               IViewModel As {ISPECloseableViewModel})
        Inherits ISPEPresenterBase(Of ViewType, IViewModel)

#Region "Methods"
        Function ShowInModalWindow() As Nullable(Of Boolean)
        Sub ShowInModelessWindow()
#End Region

    End Interface
End Namespace
