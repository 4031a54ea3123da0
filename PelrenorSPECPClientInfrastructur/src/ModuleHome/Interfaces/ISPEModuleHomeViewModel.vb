' Home-screen view model that exposes the home modules as an observable collection for binding.
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports System.Collections.ObjectModel

Namespace ModuleHome.Interfaces
    ''' <summary>
    ''' PUBLIC    INTERFACE: ISPEModuleHomeViewModel
    ''' </summary>
    Public Interface ISPEModuleHomeViewModel

#Region "Properties"
        ReadOnly Property HomeModules() As ObservableCollection(Of ISPEHomeModule)

#End Region

    End Interface
End Namespace
