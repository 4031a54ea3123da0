Imports Microsoft.Practices


Namespace Events
    ''' <summary>
    ''' Class used to raise Logout Completed event in the prism/Unity framework.
    ''' </summary>
    Public Class SPFClientLogoutCompleted
        Inherits Prism.Events.CompositePresentationEvent(Of SPFClientLogoutCompleted)
    End Class
End Namespace
