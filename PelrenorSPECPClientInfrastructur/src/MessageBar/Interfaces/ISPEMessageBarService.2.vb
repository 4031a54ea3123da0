' Message bar service with four severities (success, warning, information and error), each with
' the same seven overloads. Four functions build an item from a message, with optional
' more-information text and an optional action plus parameter array, and return it as the concrete
' SPEMessageBarItem. Three subs take an existing item, several items, or several items plus an
' SPEMessageBarActivate choice. Close and the settable InformationMessages collection complete the
' contract.
Imports Pelrenor.SPECP.Client.Infrastructure.MessageBar.Classes
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace MessageBar.Interfaces
    Public Interface ISPEMessageBarService

#Region "Methods"

        Sub Close()
        ''' <summary>
        ''' Returning the created item lets the caller keep a reference to the entry that was shown.
        ''' </summary>
        Function ShowSuccess(pstrMessage As String) As SPEMessageBarItem
        Function ShowSuccess(pstrMessage As String, pstrMoreInformation As String) As SPEMessageBarItem
        ''' <summary>
        ''' The action receives an Object array, and the parameter array given here is the value
        ''' meant for it, matching OnSelectedAction and CallbackParameter on ISPEMessageBarItem.
        ''' </summary>
        Function ShowSuccess(pstrMessage As String, pobjSelectedAction As Action(Of Object()), pobjCallbackParameter As Object()) As SPEMessageBarItem
        Function ShowSuccess(pstrMessage As String, pobjSelectedAction As Action(Of Object()), pobjCallbackParameter As Object(), pstrMoreInformation As String) As SPEMessageBarItem
        Sub ShowSuccess(pobjMessageBarItem As ISPEMessageBarItem)
        Sub ShowSuccess(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem))
        ''' <summary>
        ''' With several items, SPEMessageBarActivate picks whether the first or the last one is
        ''' activated.
        ''' </summary>
        Sub ShowSuccess(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem), penumSPEMessageBarActivate As SPEMessageBarActivate)
        Function ShowWarning(pstrMessage As String) As SPEMessageBarItem
        Function ShowWarning(pstrMessage As String, pstrMoreInformation As String) As SPEMessageBarItem
        Function ShowWarning(pstrMessage As String, pobjSelectedAction As Action(Of Object()), pobjCallbackParameter As Object()) As SPEMessageBarItem
        Function ShowWarning(pstrMessage As String, pobjSelectedAction As Action(Of Object()), pobjCallbackParameter As Object(), pstrMoreInformation As String) As SPEMessageBarItem
        Sub ShowWarning(pobjMessageBarItem As ISPEMessageBarItem)
        Sub ShowWarning(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem))
        Sub ShowWarning(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem), penumSPEMessageBarActivate As SPEMessageBarActivate)
        Function ShowInformation(pstrMessage As String) As SPEMessageBarItem
        Function ShowInformation(pstrMessage As String, pstrMoreInformation As String) As SPEMessageBarItem
        Function ShowInformation(pstrMessage As String, pobjSelectedAction As Action(Of Object()), pobjCallbackParameter As Object()) As SPEMessageBarItem
        Function ShowInformation(pstrMessage As String, pobjSelectedAction As Action(Of Object()), pobjCallbackParameter As Object(), pstrMoreInformation As String) As SPEMessageBarItem
        Sub ShowInformation(pobjMessageBarItem As ISPEMessageBarItem)
        Sub ShowInformation(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem))
        Sub ShowInformation(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem), penumSPEMessageBarActivate As SPEMessageBarActivate)
        Function ShowError(pstrMessage As String) As SPEMessageBarItem
        Function ShowError(pstrMessage As String, pstrMoreInformation As String) As SPEMessageBarItem
        Function ShowError(pstrMessage As String, pobjSelectedAction As Action(Of Object()), pobjCallbackParameter As Object()) As SPEMessageBarItem
        Function ShowError(pstrMessage As String, pobjSelectedAction As Action(Of Object()), pobjCallbackParameter As Object(), pstrMoreInformation As String) As SPEMessageBarItem
        Sub ShowError(pobjMessageBarItem As ISPEMessageBarItem)
        Sub ShowError(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem))
        Sub ShowError(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem), penumSPEMessageBarActivate As SPEMessageBarActivate)
#End Region

#Region "Properties"

        ''' <summary>
        ''' As an ObservableCollection, it raises change notifications, so bound WPF controls update
        ''' as entries are added or removed.
        ''' </summary>
        Property InformationMessages() As ObservableCollection(Of ISPEMessageBarItem)

#End Region

    End Interface
End Namespace
