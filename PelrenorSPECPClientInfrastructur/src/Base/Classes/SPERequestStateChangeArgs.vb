Imports Pelrenor.SPECP.Client.Infrastructure.Base.Interfaces

Namespace Base.Classes

    ''' <summary>
    ''' Used as action arguments as part of the close of a view. Contains additional information
    ''' like which module should be activated if the user selects yes in the save dialog.
    '''</summary>
    Public Class SPERequestStateChangeArgs
        ''' <summary>
        ''' Gets or sets the module which should be activated as soon as the action has been selected.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property RequestedModule As ISPEHomeModule

        ''' <summary>
        ''' Initializes a new instance of the <see cref="SPERequestStateChangeArgs"/> class.
        ''' </summary>
        ''' <param name="pobjRequestedModule">The requested module.</param>
        ''' <remarks></remarks>
        Public Sub New(pobjRequestedModule As ISPEHomeModule)
            ' Nothing is accepted. RequestStateChange without arguments passes Nothing instead of
            ' an instance, so handlers must allow both.
            RequestedModule = pobjRequestedModule
        End Sub
    End Class
End Namespace
