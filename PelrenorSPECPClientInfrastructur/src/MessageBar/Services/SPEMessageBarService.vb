Imports System.ComponentModel.Composition
Imports System.Collections.ObjectModel
Imports System.Linq

Imports Microsoft.Practices.Prism.ViewModel

Imports Pelrenor.SPECP.Client.Infrastructure.MessageBar.Classes
Imports Pelrenor.SPECP.Client.Infrastructure.MessageBar.Enums
Imports Pelrenor.SPECP.Client.Infrastructure.MessageBar.Interfaces

Namespace MessageBar.Services
    ''' <summary>
    ''' Represents class that implements MessageBoxes to the client application
    ''' </summary>
    <PartCreationPolicy(CreationPolicy.Shared), Export(GetType(ISPEMessageBarService))>
    Public Class SPEMessageBarService
        Inherits NotificationObject
        Implements ISPEMessageBarService

        ''' <summary>
        ''' One instance serves the whole container, because the class is exported as Shared, so
        ''' every importer reads and writes these same four collections. Only the success collection
        ''' is given a clear-out span: warning, error and information items stay until Close is
        ''' called or they are removed elsewhere.
        ''' </summary>
        Public Sub New()
            WarningMessages = New ObservableCollection(Of ISPEMessageBarItem)()
            ErrorMessages = New ObservableCollection(Of ISPEMessageBarItem)()
            InformationMessages = New ObservableCollection(Of ISPEMessageBarItem)()
            ' The span is seven seconds, e.g. a success notice added now should be gone from
            ' SuccessMessages about seven seconds later without any call to Close.
            SuccessMessages = New SPEAutoClearObservableCollection(Of ISPEMessageBarItem)(TimeSpan.FromSeconds(7))
        End Sub

        ''' <summary>
        ''' Gets or sets the collection of the warning messages.
        ''' </summary>                
        Public Property WarningMessages As ObservableCollection(Of ISPEMessageBarItem) Implements ISPEMessageBarService.WarningMessages

        ''' <summary>
        ''' Gets or sets the collection of the error messages.
        ''' </summary>                
        Public Property ErrorMessages As ObservableCollection(Of ISPEMessageBarItem) Implements ISPEMessageBarService.ErrorMessages

        ''' <summary>
        ''' Gets or sets the collection of the information messages.
        ''' </summary>                
        Public Property InformationMessages As ObservableCollection(Of ISPEMessageBarItem) Implements ISPEMessageBarService.InformationMessages

        ''' <summary>
        ''' Gets or sets the collection of the success messages.
        ''' </summary>                
        Public Property SuccessMessages As SPEAutoClearObservableCollection(Of ISPEMessageBarItem) Implements ISPEMessageBarService.SuccessMessages

#Region "ShowSuccess"
        ''' <summary>
        ''' Shows the success message with message
        ''' </summary>
        ''' <param name="pstrMessage">The message's content.</param>
        ''' <returns></returns>
        Public Function ShowSuccess(pstrMessage As String) As SPEMessageBarItem Implements ISPEMessageBarService.ShowSuccess

            ' Every Function overload builds a fresh item, adds it to the matching collection and
            ' returns that same instance, so the caller can keep a handle to it. The message text
            ' is passed to the item unchecked, so Nothing is not rejected here.
            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage)

            ShowMessage(SPEMessageBarType.Success, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the success message with message and more information
        ''' </summary>
        ''' <param name="pstrMessage">The message's content</param>
        ''' <param name="pstrMoreInformation">More information message</param>
        ''' <returns>Message Bar item</returns>
        Public Function ShowSuccess(pstrMessage As String, pstrMoreInformation As String) As SPEMessageBarItem Implements ISPEMessageBarService.ShowSuccess

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            ' The object initializer fills in the extra properties before ShowMessage adds the
            ' item. Any listener on the collection therefore sees a complete item when the add
            ' notification fires.
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage) With {
                   .MoreInformation = pstrMoreInformation
               }

            ShowMessage(SPEMessageBarType.Success, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the success message with the message and selection action and the callback parameters
        ''' </summary>
        ''' <param name="pstrMessage">The message's content</param>
        ''' <param name="pobjSelectedAction">The action which is performed when message is selected</param>
        ''' <param name="pobjCallbackParameter">The list of arguments to be passed to the pobjSelectedAction function</param>
        ''' <returns>Message Bar item</returns>
        Public Function ShowSuccess(
            pstrMessage As String,
            pobjSelectedAction As Action(Of Object()),
            pobjCallbackParameter As Object()) As SPEMessageBarItem Implements ISPEMessageBarService.ShowSuccess

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            ' The selected action and its callback parameters are stored as given. Either may be
            ' Nothing, and neither is invoked here.
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage) With {
                   .OnSelectedAction = pobjSelectedAction,
                   .CallbackParameter = pobjCallbackParameter
               }

            ShowMessage(SPEMessageBarType.Success, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the success message with message selection action and more information
        ''' </summary>
        ''' <param name="pstrMessage">The message's content</param>
        ''' <param name="pobjSelectedAction">The action which should be performed when message is selected</param>
        ''' <param name="pstrMoreInformation">More information message</param>  
        ''' <returns>Message Bar item</returns>
        Public Function ShowSuccess(
            pstrMessage As String,
            pobjSelectedAction As Action(Of Object()),
            pobjCallbackParameter As Object(),
            pstrMoreInformation As String) As SPEMessageBarItem Implements ISPEMessageBarService.ShowSuccess

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage) With {
                   .OnSelectedAction = pobjSelectedAction,
                   .CallbackParameter = pobjCallbackParameter,
                   .MoreInformation = pstrMoreInformation
               }

            ShowMessage(SPEMessageBarType.Success, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the success message with the message item
        ''' </summary>
        ''' <param name="pobjMessageBarItem">Message Bar item to be shown</param>
        Public Sub ShowSuccess(pobjMessageBarItem As ISPEMessageBarItem) Implements ISPEMessageBarService.ShowSuccess

            ' ShowMessage has no null check of its own, so this guard is what keeps Nothing out of
            ' the collection. A null item is ignored silently.
            If pobjMessageBarItem Is Nothing Then
                Return
            End If

            ShowMessage(SPEMessageBarType.Success, pobjMessageBarItem)

        End Sub

        ''' <summary>
        ''' Shows the success message with the IEnumerable group of message barItems
        ''' </summary>
        ''' <param name="pobjMessageBarItems">IEnumerable group of barItems to be shown</param>
        Public Sub ShowSuccess(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem)) Implements ISPEMessageBarService.ShowSuccess

            ' Overloads without an activation choice bring the first item of the sequence to the
            ' front.
            ShowMessages(SPEMessageBarType.Success, pobjMessageBarItems, SPEMessageBarActivate.First)

        End Sub

        ''' <summary>
        ''' Shows the success message with the IEnumerable group of message barItems
        ''' </summary>
        ''' <param name="pobjMessageBarItems">IEnumerable group of barItems to be shown</param>
        ''' <param name="penumSPEMessageBarActivate">Specifies which message should be activated from the IEnumerable group of collections</param>
        Public Sub ShowSuccess(
                pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem),
                penumSPEMessageBarActivate As SPEMessageBarActivate) Implements ISPEMessageBarService.ShowSuccess

            ShowMessages(SPEMessageBarType.Success, pobjMessageBarItems, penumSPEMessageBarActivate)

        End Sub

#End Region

#Region "ShowWarning"
        ''' <summary>
        ''' Shows the warning message with the message.
        ''' </summary>
        ''' <param name="pstrMessage">The message's content.</param>
        ''' <returns></returns>
        Public Function ShowWarning(pstrMessage As String) As SPEMessageBarItem Implements ISPEMessageBarService.ShowWarning

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage)

            ShowMessage(SPEMessageBarType.Warning, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the warning message with message and more information.
        ''' </summary>
        ''' <param name="pstrMessage">The message's content.</param>
        ''' <param name="pstrMoreInformation">More information message.</param>
        ''' <returns></returns>
        Public Function ShowWarning(pstrMessage As String, pstrMoreInformation As String) As SPEMessageBarItem Implements ISPEMessageBarService.ShowWarning

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage) With {
                   .MoreInformation = pstrMoreInformation
               }

            ShowMessage(SPEMessageBarType.Warning, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the warning message with the message and selection action and the callback parameters.
        ''' </summary>
        ''' <param name="pstrMessage">The message's content.</param>
        ''' <param name="pobjSelectedAction">The action which should be performed when the message is selected.</param>
        ''' <param name="pobjCallbackParameter">The list of arguments to pass to the pobjSelectedAction function.</param>      
        ''' <returns></returns>
        Public Function ShowWarning(
            pstrMessage As String,
            pobjSelectedAction As Action(Of Object()),
            pobjCallbackParameter As Object()) As SPEMessageBarItem Implements ISPEMessageBarService.ShowWarning

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage) With {
                   .OnSelectedAction = pobjSelectedAction,
                   .CallbackParameter = pobjCallbackParameter
               }

            ShowMessage(SPEMessageBarType.Warning, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the warning message with message selection action and more information.
        ''' </summary>
        ''' <param name="pstrMessage">The message's content.</param>
        ''' <param name="pobjSelectedAction">The action which should be performed when the message is selected.</param>
        ''' <param name="pstrMoreInformation">More information message.</param>  
        ''' <returns></returns>
        Public Function ShowWarning(
            pstrMessage As String,
            pobjSelectedAction As Action(Of Object()),
            pobjCallbackParameter As Object(),
            pstrMoreInformation As String) As SPEMessageBarItem Implements ISPEMessageBarService.ShowWarning

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage) With {
                   .OnSelectedAction = pobjSelectedAction,
                   .CallbackParameter = pobjCallbackParameter,
                   .MoreInformation = pstrMoreInformation
               }

            ShowMessage(SPEMessageBarType.Warning, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the warning message with the message item.
        ''' </summary>
        ''' <param name="pobjMessageBarItem">The message bar item to show.</param>     
        Public Sub ShowWarning(pobjMessageBarItem As ISPEMessageBarItem) Implements ISPEMessageBarService.ShowWarning

            ' A null item is ignored, as in the success overload.
            If pobjMessageBarItem Is Nothing Then
                Return
            End If

            ShowMessage(SPEMessageBarType.Warning, pobjMessageBarItem)

        End Sub

        ''' <summary>
        ''' Shows the warning message with the IEnumerable group of message barItems.
        ''' </summary>
        ''' <param name="pobjMessageBarItems">The message bar item to show.</param>     
        Public Sub ShowWarning(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem)) Implements ISPEMessageBarService.ShowWarning

            ShowMessages(SPEMessageBarType.Warning, pobjMessageBarItems, SPEMessageBarActivate.First)

        End Sub

        ''' <summary>
        ''' Shows the warning message with the IEnumerable group of message barItems.
        ''' </summary>
        ''' <param name="pobjMessageBarItems">The message bar item to show.</param> 
        ''' <param name="penumSPEMessageBarActivate">Specifies which message should be activated from the IEnumerable group of collections</param>
        Public Sub ShowWarning(
                pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem),
                penumSPEMessageBarActivate As SPEMessageBarActivate) Implements ISPEMessageBarService.ShowWarning

            ShowMessages(SPEMessageBarType.Warning, pobjMessageBarItems, penumSPEMessageBarActivate)

        End Sub

#End Region

#Region "ShowInformation"

        ''' <summary>
        ''' Shows the information message including some information .
        ''' </summary>
        ''' <param name="pstrMessage">The message's content.</param>    
        ''' <returns></returns>
        Public Function ShowInformation(pstrMessage As String) As SPEMessageBarItem Implements ISPEMessageBarService.ShowInformation

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage)

            ShowMessage(SPEMessageBarType.Information, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the information message with message and more information.
        ''' </summary>
        ''' <param name="pstrMessage">The message's content.</param>
        ''' <param name="pstrMoreInformation">More information message.</param> 
        ''' <returns></returns>
        Public Function ShowInformation(pstrMessage As String, pstrMoreInformation As String) As SPEMessageBarItem Implements ISPEMessageBarService.ShowInformation

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage) With {
                   .MoreInformation = pstrMoreInformation
               }

            ShowMessage(SPEMessageBarType.Information, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the information message with the message and selection action and callback parameters.
        ''' </summary>
        ''' <param name="pstrMessage">The message's content.</param>
        ''' <param name="pobjSelectedAction">The action which should be performed when the message is selected.</param>
        ''' <param name="pobjCallbackParameter">The list of parameters to pass to the pobjSelectedAction function.</param>  
        ''' <returns></returns>
        Public Function ShowInformation(
            pstrMessage As String,
            pobjSelectedAction As Action(Of Object()),
            pobjCallbackParameter As Object()) As SPEMessageBarItem Implements ISPEMessageBarService.ShowInformation

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage) With {
                   .OnSelectedAction = pobjSelectedAction,
                   .CallbackParameter = pobjCallbackParameter
               }

            ShowMessage(SPEMessageBarType.Information, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the information message with the message and selection action and more information.
        ''' </summary>
        ''' <param name="pstrMessage">The message's content.</param>
        ''' <param name="pobjSelectedAction">The function which should be performed when the message is selected.</param>
        ''' <param name="pstrMoreInformation">More information message.</param>      
        ''' <returns></returns>
        Public Function ShowInformation(
            pstrMessage As String,
            pobjSelectedAction As Action(Of Object()),
            pobjCallbackParameter As Object(),
            pstrMoreInformation As String) As SPEMessageBarItem Implements ISPEMessageBarService.ShowInformation

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage) With {
                   .OnSelectedAction = pobjSelectedAction,
                   .CallbackParameter = pobjCallbackParameter,
                   .MoreInformation = pstrMoreInformation
               }

            ShowMessage(SPEMessageBarType.Information, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the information message with the message item.
        ''' </summary>
        ''' <param name="pobjMessageBarItem">The message bar item to show.</param>     
        Public Sub ShowInformation(pobjMessageBarItem As ISPEMessageBarItem) Implements ISPEMessageBarService.ShowInformation

            ' A null item is ignored, as in the success overload.
            If pobjMessageBarItem Is Nothing Then
                Return
            End If

            ShowMessage(SPEMessageBarType.Information, pobjMessageBarItem)

        End Sub

        ''' <summary>
        ''' Shows the information message with the IEnumerable group of message barItems.
        ''' </summary>
        ''' <param name="pobjMessageBarItems">The message bar item to show.</param>     
        Public Sub ShowInformation(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem)) Implements ISPEMessageBarService.ShowInformation

            ShowMessages(SPEMessageBarType.Information, pobjMessageBarItems, SPEMessageBarActivate.First)

        End Sub

        ''' <summary>
        ''' Shows the information message with the IEnumerable group of message barItems.
        ''' </summary>
        ''' <param name="pobjMessageBarItems">The message bar item to show.</param>     
        ''' <param name="penumSPEMessageBarActivate">Specifies which message should be activated from the IEnumerable group of collections</param>
        Public Sub ShowInformation(
                pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem),
                penumSPEMessageBarActivate As SPEMessageBarActivate) Implements ISPEMessageBarService.ShowInformation

            ShowMessages(SPEMessageBarType.Information, pobjMessageBarItems, penumSPEMessageBarActivate)

        End Sub

#End Region

#Region "ShowError"
        ''' <summary>
        ''' Shows the Error message with the message.
        ''' </summary>
        ''' <param name="pstrMessage">The message's content.</param>
        ''' <returns></returns>
        Public Function ShowError(pstrMessage As String) As SPEMessageBarItem Implements ISPEMessageBarService.ShowError

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage)

            ShowMessage(SPEMessageBarType.Error, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the Error message with message and more information.
        ''' </summary>
        ''' <param name="pstrMessage">The message's content.</param>
        ''' <param name="pstrMoreInformation">More information message.</param>
        ''' <returns></returns>
        Public Function ShowError(pstrMessage As String, pstrMoreInformation As String) As SPEMessageBarItem Implements ISPEMessageBarService.ShowError

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage) With {
                   .MoreInformation = pstrMoreInformation
               }

            ShowMessage(SPEMessageBarType.Error, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the Error message with the message with selection action and callback parameter.
        ''' </summary>
        ''' <param name="pstrMessage">The message's content.</param>
        ''' <param name="pobjSelectedAction">The function which should be performed when the message is selected.</param>
        ''' <param name="pobjCallbackParameter">Describes callback's parameter.</param>   
        ''' <returns></returns>
        Public Function ShowError(
            pstrMessage As String,
            pobjSelectedAction As Action(Of Object()),
            pobjCallbackParameter As Object()) As SPEMessageBarItem Implements ISPEMessageBarService.ShowError

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage) With {
                   .OnSelectedAction = pobjSelectedAction,
                   .CallbackParameter = pobjCallbackParameter
               }

            ShowMessage(SPEMessageBarType.Error, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the Error message with the message with selection action and more information.
        ''' </summary>
        ''' <param name="pstrMessage">The message's content.</param>
        ''' <param name="pobjSelectedAction">The function which should be performed when the message is selected.</param>
        ''' <param name="pstrMoreInformation">More information message.</param>     
        ''' <returns></returns>
        Public Function ShowError(
            pstrMessage As String,
            pobjSelectedAction As Action(Of Object()),
            pobjCallbackParameter As Object(),
            pstrMoreInformation As String) As SPEMessageBarItem Implements ISPEMessageBarService.ShowError

            Dim mobjSPEMessageBarItem As SPEMessageBarItem
            mobjSPEMessageBarItem = New SPEMessageBarItem(pstrMessage) With {
                   .OnSelectedAction = pobjSelectedAction,
                   .CallbackParameter = pobjCallbackParameter,
                   .MoreInformation = pstrMoreInformation
               }

            ShowMessage(SPEMessageBarType.Error, mobjSPEMessageBarItem)
            Return mobjSPEMessageBarItem

        End Function

        ''' <summary>
        ''' Shows the Error message with the message item.
        ''' </summary>
        ''' <param name="pobjMessageBarItem">The message bar item to show.</param>    
        Public Sub ShowError(pobjMessageBarItem As ISPEMessageBarItem) Implements ISPEMessageBarService.ShowError
            ' A null item is ignored, as in the success overload.
            If pobjMessageBarItem Is Nothing Then
                Return
            End If

            ShowMessage(SPEMessageBarType.Error, pobjMessageBarItem)
        End Sub

        ''' <summary>
        ''' Shows the Error message with the IEnumerable group of message barItems.
        ''' </summary>
        ''' <param name="pobjMessageBarItems">The message bar item to show.</param>     
        Public Sub ShowError(pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem)) Implements ISPEMessageBarService.ShowError

            ShowMessages(SPEMessageBarType.Error, pobjMessageBarItems, SPEMessageBarActivate.First)

        End Sub

        ''' <summary>
        ''' Shows the Error message with the IEnumerable group of message barItems.
        ''' </summary>
        ''' <param name="pobjMessageBarItems">The message bar item to show.</param>     
        ''' <param name="penumSPEMessageBarActivate">Specifies which message should be activated from the IEnumerable group of collections</param>
        Public Sub ShowError(
                pobjMessageBarItems As IEnumerable(Of ISPEMessageBarItem),
                penumSPEMessageBarActivate As SPEMessageBarActivate) Implements ISPEMessageBarService.ShowError

            ShowMessages(SPEMessageBarType.Error, pobjMessageBarItems, penumSPEMessageBarActivate)

        End Sub

#End Region

        ''' <summary>
        ''' Hides all MessageBoxes.
        ''' </summary>
        Public Sub Close() Implements ISPEMessageBarService.Close

            ' Clears all four collections, including success items that have not yet timed out.
            ' The items are only dropped here; nothing is disposed.
            WarningMessages.Clear()
            ErrorMessages.Clear()
            InformationMessages.Clear()
            SuccessMessages.Clear()

        End Sub

        ''' <summary>
        ''' Clears the message bar, as Close does.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

#Region "Private Shadowed Methods"
        ''' <summary>
        ''' Shows message barItems.
        ''' </summary>
        ''' <param name="pobjMessageType">Type of message box</param>
        ''' <param name="pobjSPEMessageBarItems">Message Bar items</param>
        ''' <param name="penumSPEMessageBarActivate">Specifies which message should be activated from the IEnumerable group of collections</param>
        Private Sub ShowMessages(
            pobjMessageType As SPEMessageBarType,
            pobjSPEMessageBarItems As IEnumerable(Of ISPEMessageBarItem),
            penumSPEMessageBarActivate As SPEMessageBarActivate)

            ' Holds the one item that is brought to the front after all items have been added. It
            ' stays Nothing when no item qualifies.
            Dim mobjMessageBarItemToActivate As ISPEMessageBarItem

            ' A Nothing or empty sequence does nothing at all: no item is added and none is
            ' activated. The sequence is enumerated up to three times (Any, For Each, then First
            ' or Last). Pass a materialised list, or a query that builds new items on each pass
            ' will activate an item that was never added.
            If Not (pobjSPEMessageBarItems Is Nothing OrElse Not pobjSPEMessageBarItems.Any()) Then

                ' Items are added in sequence order. Elements that are Nothing are not filtered
                ' out here and go on to ShowMessage.
                For Each mobjMessageBarItem As ISPEMessageBarItem In pobjSPEMessageBarItems
                    ShowMessage(pobjMessageType, mobjMessageBarItem)
                Next

                mobjMessageBarItemToActivate = Nothing
                ' Only one item is activated: the first one added, or the last one added. When the
                ' chosen element is Nothing, no item is brought to the front.
                Select Case penumSPEMessageBarActivate
                    Case SPEMessageBarActivate.First
                        mobjMessageBarItemToActivate = pobjSPEMessageBarItems.FirstOrDefault()
                    Case SPEMessageBarActivate.Last
                        mobjMessageBarItemToActivate = pobjSPEMessageBarItems.LastOrDefault()
                End Select

                If Not mobjMessageBarItemToActivate Is Nothing Then
                    mobjMessageBarItemToActivate.BringToFront()
                End If

            End If

        End Sub

        ''' <summary>
        ''' Shows the message with message box.
        ''' </summary>
        ''' <param name="pobjMessageType">The Type of messageBox.</param>
        ''' <param name="pobjSPEMessageBarItem">The message bar item to show.</param>
        Private Sub ShowMessage(pobjMessageType As SPEMessageBarType, pobjSPEMessageBarItem As ISPEMessageBarItem)

            ' Each type maps to exactly one collection. A type value not listed here matches no
            ' case, so the item is dropped without error.
            Select Case pobjMessageType
                Case SPEMessageBarType.Error
                    ErrorMessages.Add(pobjSPEMessageBarItem)

                Case SPEMessageBarType.Information
                    InformationMessages.Add(pobjSPEMessageBarItem)

                Case SPEMessageBarType.Success
                    ' This is the only path into the auto-clearing collection, so only success
                    ' items expire on their own.
                    SuccessMessages.Add(pobjSPEMessageBarItem)

                Case SPEMessageBarType.Warning
                    WarningMessages.Add(pobjSPEMessageBarItem)
            End Select

        End Sub
#End Region
    End Class
End Namespace
