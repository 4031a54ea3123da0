' Counts a running total in a named performance counter, but only when the base class reports the
' counter as enabled for the given status and mask. The constructor stores the name and factory
' only in that case, so when disabled the factory stays Nothing and every Increment call does
' nothing.
Imports SPF.Server.Perfmon.Base
Imports SPF.Server.Perfmon.Interfaces

Namespace SPF.Server.Perfmon
	Public Class TotalsPerfmonCounter
        Inherits BasePerfmonCounter
        Implements ITotalsPerfmonCounter

        Private mstrCounterName As String
        Private mobjPerformanceCounterFactory As IPerformanceCounterFactory

        Public Sub New(ByVal pintPerfmonStatus As Integer, _
                       ByVal pintCounterMask As Integer,
                       ByVal pstrCounterName As String,
                       ByVal pobjPerformanceCounterFactory As IPerformanceCounterFactory)
            MyBase.New(pintPerfmonStatus, pintCounterMask)

            If IsEnabled Then
                mstrCounterName = pstrCounterName

                mobjPerformanceCounterFactory = pobjPerformanceCounterFactory
            End If

        End Sub

        Public Sub Increment() Implements ITotalsPerfmonCounter.Increment
            If Not mobjPerformanceCounterFactory Is Nothing Then
                ' Each call creates a new counter for the stored name and disposes it when the
                ' Using block ends.
                Using objCounter As IPerformanceCounter = mobjPerformanceCounterFactory.Create(mstrCounterName)
                    objCounter.Increment()
                End Using
            End If
        End Sub
    End Class
End Namespace
