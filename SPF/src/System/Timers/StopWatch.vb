' An accumulating stopwatch: Start begins timing, and Pause or Stop add the elapsed interval to a
' running total. A Start after Pause resumes that total, while any other Start resets it. The
' total changes only at Pause or Stop, so TimeSpan does not tick while the watch runs. The
' WriteToDebug methods report the total through Tracing.
Imports SPF.Diagnostics
Namespace System.Timers
Public Class StopWatch

    Private mobjDateStart As Date
    Private mobjDateStop As Date
    Private mblnIsPaused As Boolean
    Private mobjTimeSpan As TimeSpan

    Public Sub New()
        mblnIsPaused = False
        mobjTimeSpan = System.TimeSpan.Zero
    End Sub

    Public Sub Start()
        If IsPaused = True Then  ' Resume.
            mblnIsPaused = False
        Else  ' Start from scratch.
            mobjTimeSpan = System.TimeSpan.Zero
        End If
        ' Clearing the stop time lets the next Stop or Pause add exactly one interval, and
        ' repeated calls without a new Start add nothing more. For example, running 2 s, Pause,
        ' Start, then 3 s and Stop gives 5 s.
        mobjDateStop = Nothing
        mobjDateStart = Date.Now
    End Sub

    Public Sub [Stop]()
        If mobjDateStop = Nothing Then
            mobjDateStop = Date.Now
            mobjTimeSpan = mobjTimeSpan.Add(mobjDateStop.Subtract(mobjDateStart))
        End If
    End Sub

    Public Sub Pause()

        mblnIsPaused = True
        If mobjDateStop = Nothing Then
            mobjDateStop = Date.Now
            mobjTimeSpan = mobjTimeSpan.Add(mobjDateStop.Subtract(mobjDateStart))
        End If

    End Sub

    Public ReadOnly Property IsPaused() As Boolean
        Get
            Return mblnIsPaused
        End Get
    End Property

    Public ReadOnly Property TimeSpan() As TimeSpan
        Get
            Return mobjTimeSpan
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Whole seconds with their fraction, for example 1.5 for a second and a half.
        Return Me.TimeSpan.TotalSeconds.ToString()
    End Function

    Public Sub WriteToDebug()

        WriteToDebug("Time Taken")

    End Sub

    Public Sub WriteToDebug(pstrOperation As String)

        Tracing.Verbose(TracingTypes.Performance,
                        pstrOperation,
                        ToString())

    End Sub

    ''' <summary>
    ''' TimeSpan.TotalMilliseconds is the whole duration, so 1.5 seconds shows as 1500.
    ''' </summary>
    Public Sub WriteToDebugWarning(pstrOperation As String)

        Tracing.Warning(TracingTypes.Performance,
                        pstrOperation & ": " & Me.TimeSpan.TotalMilliseconds.ToString(),
                        ToString())

    End Sub

End Class
End Namespace
