' A single message bar entry: message text, optional extra information, and an action with its
' parameter array for when the entry is selected. Each event passes the item itself, so one
' handler can serve many items.
Imports Pelrenor.SPECP.Client.Infrastructure.MessageBar.Enums

Namespace MessageBar.Interfaces
    Public Interface ISPEMessageBarItem

#Region " Events "
        Event RequestBringToFront(pobjMessageBarItem As ISPEMessageBarItem)
        Event RequestRemoveFromMessageBar(pobjMessageBarItem As ISPEMessageBarItem)
#End Region ' Events

#Region " Properties "
        Property Message() As String
        Property OnSelectedAction As Action(Of Object())
        Property CallbackParameter As Object()
        Property MoreInformation() As String
#End Region ' Properties

#Region " Methods "
        Sub BringToFront()
        Sub RemoveFromMessageBar()
#End Region ' Methods

    End Interface
End Namespace
