Namespace SPF.Server.Perfmon.Interfaces

    ''' <summary>
    ''' Builds the three counter kinds for requests and database work, each from the same integer
    ''' perfmon status value passed by the caller.
    ''' </summary>
    Public Interface IPerfmonCounterFactory

        Function CreateRequestTotalsCounter(ByVal pintPerfmonStatus As Integer) As ITotalsPerfmonCounter

        Function CreateRequestDurationCounter(ByVal pintPerfmonStatus As Integer) As IDurationPerfmonCounter

        Function CreateDatabaseTotalsCounter(ByVal pintPerfmonStatus As Integer) As ITotalsPerfmonCounter

    End Interface

End Namespace
