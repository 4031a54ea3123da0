Imports Microsoft.Practices


Namespace Events
    ''' <summary>
    ''' Class used to raise Exit Completed event in the prism/Unity framework.
    ''' </summary>
    Public Class SPFClientExitCompleted
        Inherits Prism.Events.CompositePresentationEvent(Of SPFClientExitCompleted)
    End Class
End Namespace
