' Times a piece of work and records the result in two performance counters. StartClock starts a
' fresh Stopwatch. StopClock adds the elapsed ticks to the named counter and adds one to its base
' counter, creating and disposing each counter through the injected factory. Calls must come in
' pairs, start before stop: StopClock clears the stopwatch, so a second StopClock without a new
' StartClock throws. When the counter is disabled, every call does nothing.
Namespace SPF.Server.Perfmon.Implementation
    Public Class DurationPerfmonCounter
        Inherits Base.BasePerfmonCounter
        Implements Interfaces.IDurationPerfmonCounter

        Private mobjPerformanceCounterFactory As Interfaces.IPerformanceCounterFactory
        Private mstrCounterName As String
        Private mstrBaseCounterName As String
        Private mobjStopwatch As System.Diagnostics.Stopwatch

        Public Sub New(ByVal pintPerfmonStatus As Integer, _
                       ByVal pintCounterMask As Integer, _
                       ByVal pstrCounterName As String, _
                       ByVal pstrBaseCounterName As String, _
                       ByVal pobjPerformanceCounterFactory As Interfaces.IPerformanceCounterFactory)
            MyBase.New(pintPerfmonStatus, pintCounterMask)

            ' Names and factory are stored only when the counter is enabled. A disabled counter
            ' keeps them as Nothing, and no method reaches them because each checks IsEnabled
            ' first.
            If Me.IsEnabled Then
                mstrCounterName = pstrCounterName
                mstrBaseCounterName = pstrBaseCounterName
                mobjPerformanceCounterFactory = pobjPerformanceCounterFactory
            End If
        End Sub


        Public Sub StartClock() Implements Interfaces.IDurationPerfmonCounter.StartClock
            If Me.IsEnabled Then
                mobjStopwatch = New System.Diagnostics.Stopwatch
                mobjStopwatch.Start()
            End If
        End Sub

        Public Sub StopClock() Implements Interfaces.IDurationPerfmonCounter.StopClock
            If Me.IsEnabled Then
                If mobjStopwatch Is Nothing Then
                    Throw New SPFException(2561, "Stopwatch has not been initialised. The StartClock() method must be called before the StopClock() method")
                End If

                mobjStopwatch.Stop()

                Using pobjCounter As Interfaces.IPerformanceCounter = mobjPerformanceCounterFactory.Create(mstrCounterName)
                    ' The counter receives the Stopwatch's raw elapsed ticks, not milliseconds.
                    pobjCounter.IncrementBy(mobjStopwatch.ElapsedTicks)
                End Using

                Using pobjBaseCounter As Interfaces.IPerformanceCounter = mobjPerformanceCounterFactory.Create(mstrBaseCounterName)
                    pobjBaseCounter.Increment()
                End Using

                mobjStopwatch = Nothing
            End If
        End Sub

    End Class
End Namespace
