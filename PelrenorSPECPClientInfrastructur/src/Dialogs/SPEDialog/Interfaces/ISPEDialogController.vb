' Shows a prepared ISPEDialog and returns the result as an SPEMessageReturn.
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.SPEDialog.Classes

Namespace Dialogs.SPEDialog.Interfaces
    Public Interface ISPEDialogController

#Region "Methods"
        Function ShowDialog(pobjDialog As ISPEDialog) As SPEMessageReturn
#End Region

    End Interface
End Namespace
