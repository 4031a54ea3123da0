Imports System.ComponentModel.Composition
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.MessageBar.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Services.MenuService.Interfaces
Imports Microsoft.Practices.Prism.Regions

Namespace Base.Classes

    ''' <summary>
    ''' The viewmodel base class for all view models that are visualized in dedicated shell regions
    ''' In addition to providing 2 services to derived classes (menu and message bar) the class assures that the message bar gets
    ''' closed when the view is deactivated 
    ''' </summary>
    Public MustInherit Class SPEShellRegionViewModelBase
        Inherits SPEViewModelBase
        Implements ISPEShellRegionViewModel

#Region "Fields"

        ' The MEF managed field for the message bar service
        <Import(GetType(ISPEMessageBarService))>
        Private mobjMessageBarService As Lazy(Of ISPEMessageBarService)

        ' The MEF managed field for the menu service
        <Import(GetType(ISPEHomeMenuService))>
        Private mobjMenuService As Lazy(Of ISPEHomeMenuService)

#End Region

#Region "Properties"

        ''' <summary>
        ''' Access to the menu service
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property MenuService As ISPEHomeMenuService Implements ISPEShellRegionViewModel.MenuService
            Get
                ' Lazy import: the service is created on first access and is Nothing before
                ' composition.
                Return mobjMenuService.Value
            End Get
        End Property

        ''' <summary>
        ''' Access to the message bar service
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property MessageBarService As ISPEMessageBarService _
            Implements ISPEShellRegionViewModel.MessageBarService
            Get
                ' Reading this property creates the service, which is why OnNavigatedFrom checks
                ' IsValueCreated instead.
                Return mobjMessageBarService.Value
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' The navigation method should be used if the view exist in the region. The ViewModel to close shoul be notified
        ''' </summary>
        ''' <param name="navigationContext">The navigation context.</param>
        ''' <remarks></remarks>
        Public Overrides Sub OnNavigatedFrom(navigationContext As NavigationContext)
            ' Base navigation handling runs before the message bar is closed.
            MyBase.OnNavigatedFrom(navigationContext)
            ' If the message bar service has already been created close the messagebar. This would be the case if it was opened before calling Close.
            If mobjMessageBarService.IsValueCreated Then
                ' Checking IsValueCreated avoids creating the message bar service only to close
                ' it.
                MessageBarService.Close()
            End If
        End Sub

#End Region
    End Class
End Namespace
