Imports Pelrenor.SPECP.Client.Infrastructure.MessageBar.Interfaces
Imports Microsoft.Practices.Prism.ViewModel


Namespace MessageBar.Classes

    ''' <summary>
    ''' Default implementation for an SPEMessageBar Item.
    ''' Holds a message and offers a method to remove it from the collection
    ''' </summary>

    Public Class SPEMessageBarItem
        Inherits NotificationObject
        Implements ISPEMessageBarItem

#Region "Fields"

        ''' <summary>
        ''' Each setter raises PropertyChanged on every assignment, even when the value is
        ''' unchanged.
        ''' </summary>
        Private mstrMessage As String
        Private mobjCallBackParameter As Object()
        ''' <summary>
        ''' The action and its parameter array are only stored here. This class never invokes the
        ''' action.
        ''' </summary>
        Private mobjOnSelectedAction As Action(Of Object())
        Private mstrMoreInformation As String

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets or sets the Message
        ''' </summary>
        ''' <value>The Message</value>
        ''' <returns>The Message</returns>
        Public Property Message As String Implements Interfaces.ISPEMessageBarItem.Message
            Get
                Return mstrMessage
            End Get
            Set(pstrMessage As String)
                mstrMessage = pstrMessage
                'Raise the PropertyChanged Event: INotifyPropertyChanged Interface
                Me.RaisePropertyChanged(Function() Message)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the callbackparameter
        ''' </summary>
        ''' <value>The CallbackParameter</value>
        ''' <returns>The CallbackParameter</returns>
        Public Property CallbackParameter As Object() Implements Interfaces.ISPEMessageBarItem.CallbackParameter
            Get
                Return mobjCallBackParameter
            End Get
            Set(pobjCallBackParameter As Object())
                mobjCallBackParameter = pobjCallBackParameter
                'Raise the PropertyChanged Event: INotifyPropertyChanged Interface
                Me.RaisePropertyChanged(Function() CallbackParameter)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the callback action that should be invoked once the item has been selected
        ''' </summary>
        ''' <value>The callback action</value>
        ''' <returns>The callback action</returns>
        Public Property OnSelectedAction As Action(Of Object()) Implements Interfaces.ISPEMessageBarItem.OnSelectedAction
            Get
                Return mobjOnSelectedAction
            End Get
            Set(pobjOnSelectedAction As Action(Of Object()))
                mobjOnSelectedAction = pobjOnSelectedAction
                'Raise the PropertyChanged Event: INotifyPropertyChanged Interface
                Me.RaisePropertyChanged(Function() OnSelectedAction)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets More info about the exception displayed by the Message
        ''' </summary>
        ''' <value>More info about the exception</value>
        ''' <returns>More info about the exception</returns>
        Public Property MoreInformation As String Implements Interfaces.ISPEMessageBarItem.MoreInformation
            Get
                Return mstrMoreInformation
            End Get
            Set(pstrMoreInformation As String)
                mstrMoreInformation = pstrMoreInformation
                'Raise the PropertyChanged Event: INotifyPropertyChanged Interface
                Me.RaisePropertyChanged(Function() MoreInformation)
            End Set
        End Property

#End Region

#Region "Events"

        ''' <summary>
        ''' Occurs when the message item itself should be brought to front
        ''' </summary>
        Public Event RequestBringToFront(sender As ISPEMessageBarItem) Implements Interfaces.ISPEMessageBarItem.RequestBringToFront

        ''' <summary>
        ''' Occurs when the message item itself should be removed from the message bar
        ''' </summary>
        Public Event RequestRemoveFromMessageBar(sender As ISPEMessageBarItem) Implements Interfaces.ISPEMessageBarItem.RequestRemoveFromMessageBar

#End Region

#Region "Methods"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="SPEMessageBarItem"></see> class.
        ''' </summary>
        ''' <param name="pstrMessage">The message.</param>
        Public Sub New(pstrMessage As String)
            ' MoreInformation starts out as the same text as Message until a caller replaces it.
            ' No handlers can be attached yet, so the change notifications raised here reach
            ' nobody.
            Me.Message = pstrMessage
            Me.MoreInformation = pstrMessage
        End Sub

        ''' <summary>
        ''' Brings the message bar item to the front of the message bar
        ''' </summary>
        Public Sub BringToFront() Implements Interfaces.ISPEMessageBarItem.BringToFront
            ' This only raises the event and has no effect unless the owner of the bar has
            ' subscribed. The item passes itself so the handler knows which entry to move.
            RaiseEvent RequestBringToFront(Me)
        End Sub
        ''' <summary>
        ''' tell the UIMaster to remove me from the message bar
        ''' </summary>
        Public Sub RemoveFromMessageBar() Implements Interfaces.ISPEMessageBarItem.RemoveFromMessageBar
            ' The item cannot remove itself. The collection holding it must handle this event,
            ' otherwise the call does nothing.
            RaiseEvent RequestRemoveFromMessageBar(Me)
        End Sub

#End Region

End Class

End Namespace
