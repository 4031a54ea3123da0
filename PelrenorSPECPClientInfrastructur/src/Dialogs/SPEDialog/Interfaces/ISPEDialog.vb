' Data for one SPE message dialog: type, button set, title, text, an optional exception, help
' article IDs with an enable flag, and a writable MessageResult of type SPEMessageReturn.
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.SPEDialog.Classes

Namespace Dialogs.SPEDialog.Interfaces
    Public Interface ISPEDialog

#Region " Properties "

        Property DialogType() As SPEMessageDialogType
        Property MessageResult() As SPEMessageReturn
        Property Buttons() As SPEMessageButtons
        Property Title() As String
        Property MessageText() As String
        Property MessageException() As Exception
        Property IsHelpEnabled() As Boolean
        Property HelpArticleID() As String
        Property HelpSubArticleID() As String

#End Region ' Properties

    End Interface
End Namespace
