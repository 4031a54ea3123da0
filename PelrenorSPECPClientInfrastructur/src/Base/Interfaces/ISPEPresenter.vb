Imports System.Windows

Namespace Base.Interfaces

    ''' <summary>
    ''' Defines the base interface for all presenters
    ''' </summary>
    ''' <typeparam name="ViewType">The type of the view</typeparam>
    ''' <typeparam name="IViewModelType">The implemented view model interface to which the presenter is bound to.</typeparam>
    ''' <remarks></remarks>
    Public Interface ISPEPresenterBase(Of ViewType As FrameworkElement, IViewModelType)
        ''' <summary>
        ''' Access to the view managed by this presenter
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property View As ViewType

        ''' <summary>
        ''' Access to the view model
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property ViewModel As IViewModelType
    End Interface
End Namespace
