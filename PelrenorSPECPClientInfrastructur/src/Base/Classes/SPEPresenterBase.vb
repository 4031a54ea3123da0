Imports System.Windows
Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces
Imports Pelrenor.SPECP.Client.Infrastructure.Regions
Imports Microsoft.Practices.Prism.Regions

Namespace Base.Classes

    ''' <summary>
    ''' The base class for all presenters
    ''' </summary>
    ''' <typeparam name="ViewType"></typeparam>
    ''' <typeparam name="IViewModelType"></typeparam>
    ''' <remarks></remarks>
    Public MustInherit Class SPEPresenterBase(Of ViewType As FrameworkElement, IViewModelType)
        Implements ISPEPresenterBase(Of ViewType, IViewModelType)
        Implements IDisposable

#Region "Fields"

        ''' <summary>
        ''' Lazy, so the view and view model are created on first access to View or ViewModel, not
        ''' by the presenter constructor.
        ''' </summary>
        Private mobjView As Lazy(Of ViewType)
        Private mobjViewModel As Lazy(Of IViewModelType)
        Private mobjRegionManager As IRegionManager
        Private mobjRegionManagerHelper As ISPERegionManagerHelper

#End Region

#Region "Properties"

        ''' <summary>
        '''     Access to the view managed by this presenter
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property View As ViewType Implements ISPEPresenterBase(Of ViewType, IViewModelType).View
            Get
                ' After Dispose this field is Nothing, and the property throws
                ' NullReferenceException.
                Return mobjView.Value
            End Get
        End Property

        ''' <summary>
        '''     Access to the view model
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ViewModel As IViewModelType _
            Implements ISPEPresenterBase(Of ViewType, IViewModelType).ViewModel
            Get
                Return mobjViewModel.Value
            End Get
        End Property


        ''' <summary>
        '''     Access to the region manager
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property RegionManager As IRegionManager
            Get
                Return mobjRegionManager
            End Get
        End Property

        ''' <summary>
        '''     Access to the region manager helper component.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property RegionManagerHelper As ISPERegionManagerHelper
            Get
                Return mobjRegionManagerHelper
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        '''     Initializes a new instance of the <see cref="SPEPresenterBase" /> class.
        ''' </summary>
        ''' <param name="pobjView">The view.</param>
        ''' <param name="pobjViewModel">The view model.</param>
        ''' <param name="pobjRegionManager">The region manager.</param>
        ''' <exception cref="NullReferenceException"></exception>
        ''' <remarks></remarks>
        Public Sub New(pobjRegionManager As IRegionManager,
                       pobjRegionManagerHelper As ISPERegionManagerHelper,
                       pobjView As Lazy(Of ViewType),
                       pobjViewModel As Lazy(Of IViewModelType))
            ' All four arguments are required. The first missing one throws before any field is
            ' assigned, and the parameter name is the exception message.
            If pobjRegionManager Is Nothing Then
                Throw New NullReferenceException("pobjRegionManager")
            End If

            If pobjRegionManagerHelper Is Nothing Then
                Throw New NullReferenceException("pobjRegionManagerHelper")
            End If

            If pobjView Is Nothing Then
                Throw New NullReferenceException("pobjView")
            End If

            If pobjViewModel Is Nothing Then
                Throw New NullReferenceException("pobjViewModel")
            End If

            ' References are kept as passed and are released only by Dispose.
            mobjRegionManager = pobjRegionManager
            mobjRegionManagerHelper = pobjRegionManagerHelper
            mobjViewModel = pobjViewModel
            mobjView = pobjView
        End Sub

#End Region

#Region "IDisposeable Implementation"

        Private disposedValue As Boolean ' To detect redundant calls

        ''' <summary>
        '''     Release references to dependent objects like view model, view, or region manage
        ''' </summary>
        ''' <param name="disposing">if set to <c>true</c> [disposing].</param>
        ''' <remarks></remarks>
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Dispose(False) clears nothing. References are dropped only on the first
            ' Dispose(True).
            If Not Me.disposedValue Then
                If disposing Then
                    mobjRegionManager = Nothing
                    mobjRegionManagerHelper = Nothing
                    mobjView = Nothing
                    mobjViewModel = Nothing
                End If
            End If
            ' Set on every call, so a second Dispose does nothing even if the first was
            ' Dispose(False).
            Me.disposedValue = True
        End Sub

        ''' <summary>
        '''     Releases unmanaged and - optionally - managed resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            ' Keeps a finalizer declared in a derived class from running again after explicit
            ' disposal.
            GC.SuppressFinalize(Me)
        End Sub

#End Region
    End Class
End Namespace
