' Convenience front end for message dialogs at four severities. Info, warning and error each offer
' five overloads: message only, with a button set, with help article and sub-article IDs, with
' buttons and help IDs, or with buttons and a help-enabled flag. Every call returns an
' SPEMessageReturn.
Imports Pelrenor.SPECP.Client.Infrastructure.Dialogs.SPEDialog.Classes

Namespace Dialogs.SPEDialog.Interfaces
    Public Interface ISPEDialogService

#Region "       Methods         "
        'Info
        Function ShowInfo(pstrMessage As String) As SPEMessageReturn
        Function ShowInfo(pstrMessage As String, pobjButtons As SPEMessageButtons) As SPEMessageReturn
        ''' <summary>
        ''' Help IDs are plain strings, so a call with three strings resolves here, while a call
        ''' with a button value as the second argument resolves to the overload above.
        ''' </summary>
        Function ShowInfo(pstrMessage As String, pstrHelpArticleID As String, pstrHelpSubArticleID As String) As SPEMessageReturn
        Function ShowInfo(pstrMessage As String, pobjButtons As SPEMessageButtons, pstrHelpArticleID As String, pstrHelpSubArticleID As String) As SPEMessageReturn
        ''' <summary>
        ''' Switches help on or off with a flag instead of supplying article IDs.
        ''' </summary>
        Function ShowInfo(pstrMessage As String, pobjButtons As SPEMessageButtons, lblnIsHelpEnabled As Boolean) As SPEMessageReturn

        'Warning
        Function ShowWarning(pstrMessage As String) As SPEMessageReturn
        Function ShowWarning(pstrMessage As String, pobjButtons As SPEMessageButtons) As SPEMessageReturn
        Function ShowWarning(pstrMessage As String, pstrHelpArticleID As String, pstrHelpSubArticleID As String) As SPEMessageReturn
        Function ShowWarning(pstrMessage As String, pobjButtons As SPEMessageButtons, pstrHelpArticleID As String, pstrHelpSubArticleID As String) As SPEMessageReturn
        Function ShowWarning(pstrMessage As String, pobjButtons As SPEMessageButtons, lblnIsHelpEnabled As Boolean) As SPEMessageReturn

        'Error
        Function ShowError(pstrMessage As String) As SPEMessageReturn
        Function ShowError(pstrMessage As String, pobjButtons As SPEMessageButtons) As SPEMessageReturn
        Function ShowError(pstrMessage As String, pstrHelpArticleID As String, pstrHelpSubArticleID As String) As SPEMessageReturn
        Function ShowError(pstrMessage As String, pobjButtons As SPEMessageButtons, pstrHelpArticleID As String, pstrHelpSubArticleID As String) As SPEMessageReturn
        Function ShowError(pstrMessage As String, pobjButtons As SPEMessageButtons, lblnIsHelpEnabled As Boolean) As SPEMessageReturn

        'Exception
        Function ShowException(pobjException As Exception) As SPEMessageReturn
        Function ShowException(pstrMessage As String, pobjException As Exception) As SPEMessageReturn
        Function ShowException(pobjException As Exception, pstrHelpArticleID As String, pstrHelpSubArticleID As String) As SPEMessageReturn
        Function ShowException(pstrMessage As String, pobjException As Exception, pstrHelpArticleID As String, pstrHelpSubArticleID As String) As SPEMessageReturn
        ''' <summary>
        ''' Mirrors the flag-based overloads of the other severities: it takes a message and buttons
        ''' but no Exception object.
        ''' </summary>
        Function ShowException(pstrMessage As String, pobjButtons As SPEMessageButtons, lblnIsHelpEnabled As Boolean) As SPEMessageReturn

#End Region ' Methods

    End Interface
End Namespace
