Namespace SPF.Server.Perfmon.Interfaces

    ''' <summary>
    ''' Adds a start and stop clock pair for timed spans.
    ''' </summary>
    Public Interface IDurationPerfmonCounter
        Inherits IPerfmonCounter

        Sub StartClock()

        Sub StopClock()

    End Interface

End Namespace
