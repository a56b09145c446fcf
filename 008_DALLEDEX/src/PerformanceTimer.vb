''' <summary>
''' A high-resolution interval timer on Stopwatch.
''' </summary>
Public Class PerformanceTimer

    ''' <summary>
    ''' One Stopwatch per instance. It is created stopped, and only Start or the auto-start
    ''' constructor runs it.
    ''' </summary>
    Private ReadOnly moWatch As New Stopwatch

    Public Sub New()
    End Sub

    Public Sub New(ByVal pbAutoStart As Boolean)
        If pbAutoStart Then Start()
    End Sub

    ''' <summary>Ticks per second of CurrentTimeTicks.</summary>
    Public Shared ReadOnly Property TimerFrequecy As Long
        Get
            ' These are Stopwatch ticks, whose rate depends on the hardware. They are not
            ' TimeSpan's 100 ns ticks.
            Return Stopwatch.Frequency
        End Get
    End Property

    Public Shared Function CurrentTimeTicks() As Long
        ' A raw timestamp. The difference of two readings divided by TimerFrequecy gives seconds.
        Return Stopwatch.GetTimestamp()
    End Function

    Public Sub Start()
        ' Restart zeroes the elapsed time, so calling Start again begins a new interval instead of
        ' adding to the old one.
        moWatch.Restart()
    End Sub

    Public Function StopTicks() As Long
        ' The value is read after stopping. The Elapsed properties can also be read while the
        ' watch is still running.
        moWatch.Stop()
        Return ElapsedTicks
    End Function

    Public Function StopMilliseconds() As Decimal
        moWatch.Stop()
        Return ElapsedMilliseconds
    End Function

    Public Function StopSeconds() As Decimal
        moWatch.Stop()
        Return ElapsedSeconds
    End Function

    Public ReadOnly Property ElapsedTicks As Long
        Get
            Return moWatch.ElapsedTicks
        End Get
    End Property

    Public ReadOnly Property ElapsedMilliseconds As Decimal
        Get
            ' Ticks are converted through Frequency in Decimal, keeping the fraction: 3,000,000
            ' ticks at 10,000,000 per second give 300 ms.
            Return CDec(moWatch.ElapsedTicks) * 1000D / Stopwatch.Frequency
        End Get
    End Property

    Public ReadOnly Property ElapsedSeconds As Decimal
        Get
            Return CDec(moWatch.ElapsedTicks) / Stopwatch.Frequency
        End Get
    End Property

End Class
