Namespace Events

    ''' <summary>
    ''' Event which is called when application needs to exit
    ''' </summary>
    Public Class SPEApplicationExitEvent
        Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of SPEApplicationExitEvent)

    End Class

End Namespace
