Imports System.Collections.ObjectModel
Imports System.Windows.Threading

Namespace MessageBar.Classes
''' <summary>
''' Custom implementation of an observable collection that is able to automatically clears itself.
''' </summary>
''' <typeparam name="T">A generic type</typeparam>
''' 
Public Class SPEAutoClearObservableCollection(Of T)
    Inherits ObservableCollection(Of T)

#Region "Fields"
    Private mobjTimer As DispatcherTimer
    Private mobjTimeSpan As TimeSpan
#End Region

    ''' <summary>
    ''' Initializes a new instance of the <see cref="SPEAutoClearObservableCollection(Of T)"></see> class.
    ''' </summary>
    ''' <param name="pobjRemoveTime">The time interval used to decide when the list will be automatically cleared.</param>
    Public Sub New(ByVal pobjRemoveTime As TimeSpan)
        mobjTimeSpan = pobjRemoveTime
        ' This DispatcherTimer constructor starts the timer at once, which is why it is stopped on
        ' the next line. The timer runs on the dispatcher of the constructing thread, so build the
        ' collection on the UI thread.
        mobjTimer = New DispatcherTimer(mobjTimeSpan, DispatcherPriority.Normal, AddressOf AutoClearList, Dispatcher.CurrentDispatcher)
        mobjTimer.Stop()
    End Sub

    ''' <summary>
    ''' Inserts an item into the collection at the specified index.
    ''' </summary>
    ''' <param name="index">The zero-based index at which the item should be inserted.</param>
    ''' <param name="item">The object to insert.</param>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
        ' Add and Insert both come here, but removals and replacements do not restart the
        ' countdown.
        MyBase.InsertItem(index, item)
        'starts the timer, stopping it first to reset the countdown
        mobjTimer.Stop()
        ' Each insert restarts the countdown, so the list clears one interval after the last
        ' insertion. With 5 seconds and items added at 0s and 3s, it clears at 8s.
        mobjTimer.Interval = mobjTimeSpan
        mobjTimer.Start()
    End Sub

    ''' <summary>
    ''' Clears all the elements in the collection.
    ''' </summary>
    ''' <param name="pobjObject">Not used.</param>
    ''' <param name="e">Not used.</param>
    Private Sub AutoClearList(ByVal pobjObject As Object, e As EventArgs)
        ' If the list was emptied some other way, the timer is left running and keeps ticking
        ' harmlessly until the next insert.
        If (Me.Count > 0) Then
            ' ClearItems raises a single Reset notification, not one per item.
            ClearItems()
            mobjTimer.[Stop]()
        End If
    End Sub

End Class
End Namespace
