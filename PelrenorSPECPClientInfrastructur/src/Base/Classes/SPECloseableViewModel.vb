Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces

Namespace Base.Classes

    ''' <summary>
    ''' The base class for view models, which can be closed.
    ''' The view model is responsible for triggering the RequestClose event and then the presenter sets a suitable DialogResult for the view
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class SPECloseableViewModel
        Inherits SPEViewModelBase
        Implements ISPECloseableViewModel

        ''' <summary>
        ''' The base class constructor
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub New()

        End Sub

        ''' <summary>
        ''' Fires the  <see cref="ISPECloseableViewModel.RequestClose"/> event notifying the subscribers to hadle it.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Sub Close() Implements ISPECloseableViewModel.Close
            ' Raising the event with no subscribers does nothing, so Close has no effect until a
            ' presenter has attached a handler. Overrides must call MyBase.Close or the view is
            ' never asked to close.
            RaiseEvent RequestClose()
        End Sub

        ''' <summary>
        ''' Raised when the associated view for this view model should be closed
        ''' </summary>
        ''' <remarks></remarks>
        Public Event RequestClose() Implements ISPECloseableViewModel.RequestClose
    End Class
End Namespace
