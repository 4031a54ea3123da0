Namespace Events


    ''' <summary>
    ''' Event signalled when an exit of the CLient Shell is requested
    ''' </summary>
    Public Class SPEApplicationExitRequestedEvent
        Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of SPEApplicationExitRequestedEvent)

    End Class

End Namespace
