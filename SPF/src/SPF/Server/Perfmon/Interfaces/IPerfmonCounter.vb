Namespace SPF.Server.Perfmon.Interfaces

    ''' <summary>
    ''' Shared base of totals and duration counters, exposing a read-only enabled flag.
    ''' </summary>
    Public Interface IPerfmonCounter

        ReadOnly Property IsEnabled() As Boolean

    End Interface

End Namespace
