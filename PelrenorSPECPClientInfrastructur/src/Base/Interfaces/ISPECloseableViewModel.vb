Imports Pelrenor.SPECP.Client.Infrastructure.Base.Classes

Namespace Base.Interfaces

    ''' <summary>
    ''' Represents a view that can be closed
    '''</summary>
    Public Interface ISPECloseableViewModel
        Inherits ISPEViewModel

        ''' <summary>
        ''' Closes the view
        ''' </summary>
        ''' <remarks></remarks>
        Sub Close()

        ''' <summary>
        ''' Raised when the view should be closed.
        ''' </summary>
        ''' <remarks></remarks>
        Event RequestClose()
    End Interface
End Namespace
