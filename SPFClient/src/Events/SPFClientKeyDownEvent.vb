Imports Microsoft.Practices

Namespace Events
    ''' <summary>
    ''' Class used to raise Key Down events in the prism/Unity framework.
    ''' </summary>
    Public Class SPFClientKeyDownEvent
        Inherits Prism.Events.CompositePresentationEvent(Of SPFClientKeyDownEvent)
        ''' <summary>
        ''' The event's payload type is this class, so subscribers read the key arguments from the
        ''' published instance.
        ''' </summary>
        Property KeyDownEventArgs As System.Windows.Input.KeyEventArgs
    End Class
End Namespace
