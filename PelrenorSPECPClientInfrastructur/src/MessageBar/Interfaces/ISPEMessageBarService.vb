Imports System.Collections.ObjectModel
Imports Pelrenor.SPECP.Client.Infrastructure.MessageBar.Classes

Namespace MessageBar.Interfaces
    ''' <summary>
    ''' Represents interface that implements MessageBoxes to the client application
    ''' </summary>
    Public Interface ISPEMessageBarService
        Inherits IDisposable

        ''' <summary>
        ''' Gets the collection of the warning messages.
        ''' </summary>              
        ReadOnly Property WarningMessages As ObservableCollection(Of ISPEMessageBarItem)

        ''' <summary>
        ''' Gets the collection of the error messages.
        ''' </summary>              
        ReadOnly Property ErrorMessages As ObservableCollection(Of ISPEMessageBarItem)

        ''' <summary>
        ''' Gets the collection of the information messages.
        ''' </summary>              
        ReadOnly Property InformationMessages As ObservableCollection(Of ISPEMessageBarItem)

        ''' <summary>
        ''' Gets the collection of the success messages.
        ''' </summary>              
        ReadOnly Property SuccessMessages As SPEAutoClearObservableCollection(Of ISPEMessageBarItem)

#Region "Success"
        ''' <summary>
        ''' Shows Success MessageBar with message
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <returns>Message Bar item</returns>
        Function ShowSuccess(pstrMessage As String) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Success MessageBar with message and more information
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <param name="pstrMoreInformation">More information message</param>
        ''' <returns>Message Bar item</returns>
        Function ShowSuccess(pstrMessage As String, pstrMoreInformation As String) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Success MessageBar with message and onSelectedEvent
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <param name="pobjSelectedAction"></param>
        ''' <param name="pobjCallbackParameter"></param>
        ''' <returns>Message Bar item</returns>
        Function ShowSuccess(pstrMessage As String, pobjSelectedAction As Action(Of Object()), pobjCallbackParameter As Object()) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Success MessageBar with message, call back parameter and on selected event
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <param name="pobjSelectedAction"></param>
        ''' <param name="pobjCallbackParameter"></param>
        ''' <param name="pstrMoreInformation">More information message</param>
        ''' <returns>Message Bar item</returns>
        Function ShowSuccess(
            pstrMessage As String,
            pobjSelectedAction As Action(Of Object()),
            pobjCallbackParameter As Object(),
            pstrMoreInformation As String) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Success MessageBar with the message barItem
        ''' </summary>
        ''' <param name="pobjMessageBarItem">Message Bar item</param>
        Sub ShowSuccess(pobjMessageBarItem As ISPEMessageBarItem)

        ''' <summary>
        ''' Shows Success MessageBar with the message barItems
        ''' </summary>
        ''' <param name="pobjMessageBarItems">Message Bar items</param>
        Sub ShowSuccess(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem))

        ''' <summary>
        ''' Shows Success MessageBar with the message barItems
        ''' </summary>
        ''' <param name="pobjMessageBarItems">Message Bar items</param>
        ''' <param name="penumSPEMessageBarActivate">Action on showing message</param>
        Sub ShowSuccess(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem), penumSPEMessageBarActivate As SPEMessageBarActivate)
#End Region

#Region "Warning"
        ''' <summary>
        ''' Shows Warning MessageBar with message
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <returns>Message Bar item</returns>
        Function ShowWarning(pstrMessage As String) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Warning MessageBar with message and more information
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <param name="pstrMoreInformation">More information message</param>
        ''' <returns>Message Bar item</returns>
        Function ShowWarning(pstrMessage As String, pstrMoreInformation As String) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Warning MessageBar with message and onSelectedEvent
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <param name="pobjSelectedAction"></param>
        ''' <param name="pobjCallbackParameter"></param>
        ''' <returns>Message Bar item</returns>
        Function ShowWarning(pstrMessage As String, pobjSelectedAction As Action(Of Object()), pobjCallbackParameter As Object()) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Warning MessageBar with message and onSelectedEvent
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <param name="pobjSelectedAction"></param>
        ''' <param name="pobjCallbackParameter"></param>
        ''' <param name="pstrMoreInformation">More information message</param>
        ''' <returns>Message Bar item</returns>
        Function ShowWarning(
            pstrMessage As String,
            pobjSelectedAction As Action(Of Object()),
            pobjCallbackParameter As Object(),
            pstrMoreInformation As String) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Warning MessageBar with the message barItem
        ''' </summary>
        ''' <param name="pobjMessageBarItem">Message Bar item</param>
        Sub ShowWarning(pobjMessageBarItem As ISPEMessageBarItem)

        ''' <summary>
        ''' Shows Warning MessageBar with the message barItems
        ''' </summary>
        ''' <param name="pobjMessageBarItems">Message Bar items</param>
        Sub ShowWarning(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem))

        ''' <summary>
        ''' Shows Warning MessageBar with the message barItems
        ''' </summary>
        ''' <param name="pobjMessageBarItems">Message Bar items</param>
        ''' <param name="penumSPEMessageBarActivate">Action on showing message</param>
        Sub ShowWarning(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem), penumSPEMessageBarActivate As SPEMessageBarActivate)
#End Region

#Region "Information"
        ''' <summary>
        ''' Shows Information MessageBar with message
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <returns>Message Bar item</returns>
        Function ShowInformation(pstrMessage As String) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Information MessageBar with message and more information
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <param name="pstrMoreInformation">More information message</param>
        ''' <returns>Message Bar item</returns>
        Function ShowInformation(pstrMessage As String, pstrMoreInformation As String) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Information MessageBar with message and onSelectedEvent
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <param name="pobjSelectedAction"></param>
        ''' <param name="pobjCallbackParameter"></param>
        ''' <returns>Message Bar item</returns>
        Function ShowInformation(pstrMessage As String, pobjSelectedAction As Action(Of Object()), pobjCallbackParameter As Object()) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Information MessageBar with message and onSelectedEvent
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <param name="pobjSelectedAction"></param>
        ''' <param name="pobjCallbackParameter"></param>
        ''' <param name="pstrMoreInformation">More information message</param>
        ''' <returns>Message Bar item</returns>
        Function ShowInformation(
            pstrMessage As String,
            pobjSelectedAction As Action(Of Object()),
            pobjCallbackParameter As Object(),
            pstrMoreInformation As String) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Information MessageBar with the message barItem
        ''' </summary>
        ''' <param name="pobjMessageBarItem">Message Bar item</param>
        Sub ShowInformation(pobjMessageBarItem As ISPEMessageBarItem)

        ''' <summary>
        ''' Shows Information MessageBar with the message barItems
        ''' </summary>
        ''' <param name="pobjMessageBarItems">Message Bar items</param>
        Sub ShowInformation(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem))

        ''' <summary>
        ''' Shows Information MessageBar with the message barItems
        ''' </summary>
        ''' <param name="pobjMessageBarItems">Message Bar items</param>
        ''' <param name="penumSPEMessageBarActivate">Action on showing message</param>
        Sub ShowInformation(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem), penumSPEMessageBarActivate As SPEMessageBarActivate)
#End Region

#Region "Error"
        ''' <summary>
        ''' Shows Error MessageBar with message
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <returns>Message Bar item</returns>
        Function ShowError(pstrMessage As String) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Error MessageBar with message and more information
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <param name="pstrMoreInformation">More information message</param>
        ''' <returns>Message Bar item</returns>
        Function ShowError(pstrMessage As String, pstrMoreInformation As String) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Error MessageBar with message and onSelectedEvent
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <param name="pobjSelectedAction"></param>
        ''' <param name="pobjCallbackParameter"></param>
        ''' <returns>Message Bar item</returns>
        Function ShowError(pstrMessage As String, pobjSelectedAction As Action(Of Object()), pobjCallbackParameter As Object()) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Error MessageBar with message and onSelectedEvent
        ''' </summary>
        ''' <param name="pstrMessage">Message to be shown</param>
        ''' <param name="pobjSelectedAction"></param>
        ''' <param name="pobjCallbackParameter"></param>
        ''' <param name="pstrMoreInformation">More information message</param>
        ''' <returns>Message Bar item</returns>
        Function ShowError(
            pstrMessage As String,
            pobjSelectedAction As Action(Of Object()),
            pobjCallbackParameter As Object(),
            pstrMoreInformation As String) As SPEMessageBarItem

        ''' <summary>
        ''' Shows Error MessageBar with the message barItem
        ''' </summary>
        ''' <param name="pobjMessageBarItem">Message Bar item</param>
        Sub ShowError(pobjMessageBarItem As ISPEMessageBarItem)

        ''' <summary>
        ''' Shows Error MessageBar with the message barItems
        ''' </summary>
        ''' <param name="pobjMessageBarItems">Message Bar items</param>
        Sub ShowError(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem))

        ''' <summary>
        ''' Shows Error MessageBar with the message barItems
        ''' </summary>
        ''' <param name="pobjMessageBarItems">Message Bar items</param>
        ''' <param name="penumSPEMessageBarActivate">Action on showing message</param>
        Sub ShowError(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem), penumSPEMessageBarActivate As SPEMessageBarActivate)
#End Region

        ''' <summary>
        ''' Hides all MessageBox items
        ''' </summary>
        Sub Close()
    End Interface
End Namespace
