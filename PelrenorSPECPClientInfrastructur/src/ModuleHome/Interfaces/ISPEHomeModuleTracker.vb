' Tracks the home modules in an observable collection, together with the one currently selected.
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports System.Collections.ObjectModel

Namespace ModuleHome.Interfaces
    Public Interface ISPEHomeModuleTracker

#Region "Properties"

        ReadOnly Property SelectedModule() As ISPEHomeModule
        ReadOnly Property HomeModules() As ObservableCollection(Of ISPEHomeModule)

#End Region

    End Interface
End Namespace
