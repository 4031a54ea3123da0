' Builds a region presenter for any UserControl view type and any view-model type.
Imports Microsoft.Practices.Prism.Regions
Imports System.Windows.Controls

Namespace Presenters.Interfaces
    Public Interface ISPERegionPresenterFactory

#Region "Methods"
        Function Create(Of V As {UserControl}, Vm)() As ISPERegionPresenter(Of V, Vm)
#End Region

    End Interface
End Namespace
