Namespace SPF.Server.Perfmon.Interfaces

    Public Interface ITotalsPerfmonCounter
        Inherits IPerfmonCounter

        ''' <summary>
        ''' Unlike IPerformanceCounter.Increment, this returns no value to the caller.
        ''' </summary>
        Sub Increment()

    End Interface

End Namespace
