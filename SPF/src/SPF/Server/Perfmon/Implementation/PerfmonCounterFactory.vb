' Builds the request counters and the database counter. Each is bound to its own bit mask and
' names from PerfmonConstants, and to the performance-counter factory imported through MEF. The
' caller passes the current status bits on every call, and each counter uses them to decide
' whether to act. The class is exported as NonShared, so each importer gets its own instance.
Imports System.ComponentModel.Composition

Namespace SPF.Server.Perfmon.Implementation

    <PartCreationPolicy(CreationPolicy.NonShared), Export(GetType(Interfaces.IPerfmonCounterFactory))>
    Public Class PerfmonCounterFactory
        Implements Interfaces.IPerfmonCounterFactory

#Region "Imports"

        ''' <summary>
        ''' The import is Lazy, so the underlying factory is resolved only when the
        ''' PerformanceCounterFactory property is first read, which happens when the first counter
        ''' is built.
        ''' </summary>
        <Import(GetType(Interfaces.IPerformanceCounterFactory))>
        Private mobjPerformanceCounterFactory As Lazy(Of Interfaces.IPerformanceCounterFactory)

#End Region

#Region "Properties"

        Private ReadOnly Property PerformanceCounterFactory As Interfaces.IPerformanceCounterFactory
            Get
                Return mobjPerformanceCounterFactory.Value

            End Get
        End Property

#End Region

#Region "Functions"

        ''' <summary>
        ''' Each call returns a new counter with nothing cached, so the status passed in fixes
        ''' whether that counter is enabled for its whole lifetime.
        ''' </summary>
        Public Function CreateRequestTotalsCounter(pintPerfmonStatus As Integer) As Interfaces.ITotalsPerfmonCounter Implements Interfaces.IPerfmonCounterFactory.CreateRequestTotalsCounter
            Return New TotalsPerfmonCounter(pintPerfmonStatus, _
                                            PerfmonConstants.Counter.RequestTotal.Mask, _
                                            PerfmonConstants.Counter.RequestTotal.Name, _
                                            PerformanceCounterFactory)
        End Function

        Public Function CreateRequestDurationCounter(pintPerfmonStatus As Integer) As Interfaces.IDurationPerfmonCounter Implements Interfaces.IPerfmonCounterFactory.CreateRequestDurationCounter
            Return New DurationPerfmonCounter(pintPerfmonStatus, _
                                            PerfmonConstants.Counter.RequestDuration.Mask, _
                                            PerfmonConstants.Counter.RequestDuration.Name, _
                                            PerfmonConstants.Counter.RequestDuration.BaseName, _
                                            PerformanceCounterFactory)
        End Function

        Public Function CreateDatabaseTotalsCounter(pintPerfmonStatus As Integer) As Interfaces.ITotalsPerfmonCounter Implements Interfaces.IPerfmonCounterFactory.CreateDatabaseTotalsCounter
            Return New TotalsPerfmonCounter(pintPerfmonStatus, _
                                            PerfmonConstants.Counter.DatabaseTotal.Mask, _
                                            PerfmonConstants.Counter.DatabaseTotal.Name, _
                                            PerformanceCounterFactory)
        End Function

#End Region


    End Class
End Namespace
