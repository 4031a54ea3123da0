' Holds the constants for the counter category, the machine and each counter, plus an adapter that
' exposes one named, writable System.Diagnostics.PerformanceCounter through IPerformanceCounter.
' The adapter binds to that category on the local machine ('.'). Increment failures, such as a
' counter that does not exist on the server, are traced and reported as -1 instead of thrown.
' RawValue has no such handling. The adapter owns its PerformanceCounter and releases it in
' Dispose.
Imports SPF.Diagnostics

Namespace SPF.Server.Perfmon.Implementation
    Public Class PerfmonConstants
        Public Const CategoryName As String = "SmartPlant Foundation"
        Public Const MachineName As String = "."
        Public Const RawValueWhenDisabled As Integer = -1
        Public Class Counter
            Public Class RequestTotal
                ''' <summary>
                ''' The three counters use the single bits 1, 2 and 4, tested against the status by
                ''' BasePerfmonCounter.IsEnabled. A status of 3 enables both request counters but
                ''' not the database counter.
                ''' </summary>
                Public Const Mask As Integer = 2 ^ 0 'first (and only) bit set to 1
                Public Const Name As String = "ProcessRequest: # requests executed"
            End Class
            Public Class RequestDuration
                Public Const Mask As Integer = 2 ^ 1
                Public Const Name As String = "ProcessRequest: average time per request"
                'Note that this base name is a bug in the QDB; don't change here!
                Public Const BaseName As String = "ProcessRequest: average time per request base"
            End Class
            Public Class DatabaseTotal
                Public Const Mask As Integer = 2 ^ 2
                Public Const Name As String = "Database: # requests executed"
            End Class

        End Class
    End Class

    '''<summary>
    '''This class wraps the IPerformanceCounter interface
    '''</summary>
    ''' <remarks>
    ''' Since IPerformanceCounter maps very closely onto .NET's System.Diagnostics.PerformanceCounter,
    ''' use the same naming
    ''' </remarks>
    Public Class PerformanceCounterAdapter
        Implements Interfaces.IPerformanceCounter, IDisposable

        Private mobjPerformanceCounter As System.Diagnostics.PerformanceCounter

#Region "Construction"

        Public Sub New(ByVal pstrCounterName As String)
            ' Only configures the counter here. Setting ReadOnly to False makes it writable, which
            ' Increment and IncrementBy need.
            mobjPerformanceCounter = New System.Diagnostics.PerformanceCounter()

            With mobjPerformanceCounter
                .CounterName = pstrCounterName
                .CategoryName = PerfmonConstants.CategoryName
                .MachineName = PerfmonConstants.MachineName

                .ReadOnly = False
            End With

        End Sub

#End Region

#Region "IPerformanceCounter Members"
        Public Function Increment() As Long Implements Interfaces.IPerformanceCounter.Increment
            Try
                Return mobjPerformanceCounter.Increment()
            Catch pobjException As Exception
                Tracing.Error(TracingTypes.Core, "Failed to increment PerformanceCounter '" & mobjPerformanceCounter.CounterName & _
                                                 "'. Ensure performance counters exist on the SPF server", pobjException)
                Return -1
            End Try
        End Function

        Public Function IncrementBy(ByVal plngValue As Long) As Long Implements Interfaces.IPerformanceCounter.IncrementBy
            Try
                Return mobjPerformanceCounter.IncrementBy(plngValue)
            Catch pobjException As Exception
                Tracing.Error(TracingTypes.Core, "Failed to increment PerformanceCounter '" & mobjPerformanceCounter.CounterName & _
                                                 "'  Ensure performance counters exist on the SPF server", pobjException)
                Return -1
            End Try
        End Function

        Public ReadOnly Property RawValue As Long Implements Interfaces.IPerformanceCounter.RawValue
            Get
                ' The value is read straight from the counter, so unlike the increments, any
                ' failure here reaches the caller.
                Return mobjPerformanceCounter.RawValue
            End Get
        End Property

#End Region

#Region "IDisposable Support"

        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' The flag makes repeated Dispose calls do nothing. The counter is released and the
            ' field cleared only on the disposing path.
            If Not Me.disposedValue Then
                If disposing Then
                    mobjPerformanceCounter.Dispose()
                    mobjPerformanceCounter = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region
    End Class
End Namespace
