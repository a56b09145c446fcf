' Tracks eleven in-memory activity counters (ping time, subscribed and loaded markets, account
' counts, update rates and order response speeds) and runs a background thread that samples them
' along with CPU and memory use. Callers change counters through the Increment, Decrement and
' Update methods. The thread wakes every 100 ms, and once miTimer (1000 ms) has passed since the
' last CPU reading it computes process CPU percentage, traces CPU, memory and GC figures, and
' takes one sample from each counter. About once a minute it traces each counter's sample, high,
' low and average, then resets those statistics. The constructor must create the counters before
' starting the thread, and Dispose stops the thread.
Imports System.Threading

Friend Class Performance
  Implements IDisposable

#Region "Shared Helpers"
#End Region

#Region "Private Support Classes"

  ''' <summary>
  ''' Keeps a raw value that callers change, and turns it into samples through NextSample. High, low
  ''' and average are kept over the samples and multiplied by Factor when read.
  ''' </summary>
  Private Class Counter

    Public ReadOnly Name As String
    Public ReadOnly CounterType As PerformanceCtrType
    ''' <summary>
    ''' Instance defaults to "_Total" and appears only in the per-minute trace text.
    ''' </summary>
    Public ReadOnly Instance As String
    ''' <summary>
    ''' Every counter created here uses the default Factor of 1, so reported values equal the raw
    ''' samples.
    ''' </summary>
    Public ReadOnly Factor As Double
    Public Sub New(ByVal psName As String, _
                   ByVal penType As PerformanceCtrType, _
                   Optional ByVal psInstance As String = "_Total", _
                   Optional ByVal pdblFactor As Double = 1)
      Name = psName
      CounterType = penType
      Instance = psInstance
      Factor = pdblFactor
    End Sub

    Public Sub Increment()
      mlCurrentValue += 1

    End Sub

    Public Sub IncrementBy(ByVal plCount As Long)
      mlCurrentValue += plCount
    End Sub

    Public Sub Decrement()
      mlCurrentValue -= 1

    End Sub

    Private mlCurrentValue As Long = 0
    Private mlLastValue As Long = 0
    Public Property Value As Long
      Get
        Return mlCurrentValue
      End Get
      Set(ByVal Value As Long)
        mlCurrentValue = Value

      End Set
    End Property

    Private mlSample As Long = 0
    ''' <summary>
    ''' Rate returns the growth since the previous sample and moves the baseline. For example, a
    ''' value of 150 against a last value of 100 gives 50, and the last value becomes 150. Count
    ''' measures from a baseline that only ResetHighLow moves. Any other type (Gauge) returns the
    ''' raw value. Negative differences are clamped to 0.
    ''' </summary>
    Public Function NextSample() As Long
      Dim lCurrentCount As Long = 0
      Select Case CounterType
        Case PerformanceCtrType.Rate

          lCurrentCount = Math.Max(0, mlCurrentValue - mlLastValue)
          mlLastValue = mlCurrentValue
        Case PerformanceCtrType.Count
          lCurrentCount = Math.Max(0, mlCurrentValue - mlLastValue)

        Case Else
          lCurrentCount = mlCurrentValue
      End Select
      ' A high of 0 is read as "no samples yet", so a zero sample does not count as the low. With
      ' samples 0 then 5, both high and low end up as 5.
      If mlHigh = 0 Then
        mlHigh = lCurrentCount
        mlLow = lCurrentCount
      Else
        If lCurrentCount > mlHigh Then
          mlHigh = lCurrentCount
        End If
        If lCurrentCount < mlLow Then
          mlLow = lCurrentCount
        End If
      End If
      mlSampleCount += 1
      mlSampleTotal += lCurrentCount
      mlSample = lCurrentCount

      Return lCurrentCount

    End Function

    Public ReadOnly Property Sample As Long
      Get
        ' Long times Double gives a Double, which is rounded back to Long on return.
        Return mlSample * Factor
      End Get
    End Property

    Private mlHigh As Long = 0

    Public ReadOnly Property HighValue As Long
      Get
        Return mlHigh * Factor
      End Get
    End Property

    Private mlLow As Long = 0

    Public ReadOnly Property LowValue As Long
      Get
        Return mlLow * Factor
      End Get
    End Property

    Private mlSampleTotal As Long = 0
    Private mlSampleCount As Long = 0
    Public ReadOnly Property Average As Long
      Get
        ' Dividing by at least 1 keeps the average at 0 before any sample. The result is rounded
        ' to Long, so a total of 7 over 2 samples gives 3.5, which becomes 4.
        Return (mlSampleTotal * Factor) / Math.Max(1, mlSampleCount)
      End Get
    End Property

    ''' <summary>
    ''' Starts a new statistics window. Only Count also moves its baseline here, because Rate
    ''' already moves its baseline on every sample.
    ''' </summary>
    Public Sub ResetHighLow()
      mlHigh = 0
      mlLow = 0
      mlSampleCount = 0
      mlSampleTotal = 0
      If CounterType = PerformanceCtrType.Count Then
        mlLastValue = mlCurrentValue
      End If
    End Sub

    ''' <summary>
    ''' Maps Rate to a per-second rate type and every other counter type to an item-count type.
    ''' </summary>
    Friend ReadOnly Property PerformanceCounterType As System.Diagnostics.PerformanceCounterType
      Get
        Select Case CounterType
          Case PerformanceCtrType.Rate
            Return Diagnostics.PerformanceCounterType.RateOfCountsPerSecond32
          Case Else
            Return Diagnostics.PerformanceCounterType.NumberOfItems32
        End Select
      End Get
    End Property

  End Class

#End Region

#Region "Private Members"
  ''' <summary>
  ''' Read by the sampler only for RemoteTime in the trace line.
  ''' </summary>
  Public ReadOnly Host As Host

  Private moPingTime As Counter
  Private Const mcsPingTime As String = "PingTime"
  Private moMarketCount As Counter
  Private Const mcsMarketCount As String = "MarketsSubscribed"
  Private moMarketLoaded As Counter
  Private Const mcsMarketLoaded As String = "MarketsLoaded"
  Private moMarketDetails As Counter
  Private Const mcsMarketDetails As String = "MarketDetails"
  Private moMarketUpdates As Counter
  Private Const mcsMarketUpdates As String = "MarketUpdates"

  Private moAccountCount As Counter
  Private Const mcsAccountCount As String = "AccountsSubscribed"
  Private moAccountUpdates As Counter
  Private Const mcsAccountUpdates As String = "AccountUpdates"

  Private moOrderUpdates As Counter
  Private Const mcsOrderUpdates As String = "OrderUpdates"
  Private moOrderSubmissionSpeed As Counter
  Private Const mcsOrderSubmissionSpeed As String = "OrderSubmissionSpeed"
  Private moOrderRevisionSpeed As Counter
  Private Const mcsOrderRevisionSpeed As String = "OrderRevisionSpeed"
  Private moOrderPullSpeed As Counter
  Private Const mcsOrderPullSpeed As String = "OrderPullSpeed"

  Private moProcess As Process
  Private moCPUThread As Thread
  ''' <summary>
  ''' Set by StopCPU and checked by the loop on each pass, so the thread ends within about 100 ms.
  ''' </summary>
  Private mbStopping As Boolean = False
  Private mdLastTimer As Date
  ''' <summary>
  ''' A value of zero ticks means no processor-time baseline has been taken yet.
  ''' </summary>
  Private mtLastCPUTicks As New TimeSpan(0)
  Private miTimer As Integer = 1000
  ''' <summary>
  ''' Divides the CPU percentage. It stays at 1 unless NUMBER_OF_PROCESSORS holds a positive number.
  ''' </summary>
  Private miNumberOfProcessors As Integer = 1
  Private miCPUUsage As Integer = 0
  Private mlMemUsage As Long = 0
  Private mbCPUErrorLogged As Boolean = False
  ''' <summary>
  ''' Nothing for a Date is its minimum value, so the first sampling pass always meets the
  ''' one-minute test and resets the statistics.
  ''' </summary>
  Private mdLastSave As Date = Nothing
#End Region

#Region "Private Methods"

#End Region

#Region "Constructors"
  ''' <summary>
  ''' The counters are created first because the sampler calls NextSample on each of them without
  ''' checking for Nothing.
  ''' </summary>
  Friend Sub New(ByVal poHost As DALLEDEX.APIPlus.Host)
    Me.Host = poHost
    CreateWriteCounters()
    StartCPU()

  End Sub

#End Region

#Region "Public Methods"
  Public Sub Dispose() Implements IDisposable.Dispose
    StopCPU()
  End Sub

  ''' <summary>
  ''' Gauge counters report their current value and Rate counters report growth per sample. A
  ''' failure partway leaves the remaining counters as Nothing, and the update methods below skip
  ''' those.
  ''' </summary>
  Private Sub CreateWriteCounters()
    Try
      Trace.WriteLine("Performance::CreateWriteCounters Creating Counters", "T4APIPlus")
      moPingTime = New Counter(mcsPingTime, PerformanceCtrType.Gauge)

      moMarketCount = New Counter(mcsMarketCount, PerformanceCtrType.Gauge)
      moMarketLoaded = New Counter(mcsMarketLoaded, PerformanceCtrType.Gauge)
      moMarketDetails = New Counter(mcsMarketDetails, PerformanceCtrType.Gauge)
      moMarketUpdates = New Counter(mcsMarketUpdates, PerformanceCtrType.Rate)

      moAccountCount = New Counter(mcsAccountCount, PerformanceCtrType.Gauge)
      moAccountUpdates = New Counter(mcsAccountUpdates, PerformanceCtrType.Rate)

      moOrderUpdates = New Counter(mcsOrderUpdates, PerformanceCtrType.Rate)
      moOrderSubmissionSpeed = New Counter(mcsOrderSubmissionSpeed, PerformanceCtrType.Gauge)
      moOrderRevisionSpeed = New Counter(mcsOrderRevisionSpeed, PerformanceCtrType.Gauge)
      moOrderPullSpeed = New Counter(mcsOrderPullSpeed, PerformanceCtrType.Gauge)

      moPingTime.Value = 0
      moMarketCount.Value = 0
      moMarketLoaded.Value = 0
      moMarketDetails.Value = 0
      moMarketUpdates.Value = 0
      moAccountCount.Value = 0
      moAccountUpdates.Value = 0
      moOrderUpdates.Value = 0
      moOrderSubmissionSpeed.Value = 0
      moOrderRevisionSpeed.Value = 0
      moOrderPullSpeed.Value = 0
      Trace.WriteLine("Performance::CreateWriteCounters Created Counters", "T4APIPlus")
    Catch ex As Exception
      Trace.WriteLine("Performance::CreateWriteCounters Error: " & ex.Message, "Warning")
    End Try
  End Sub

  ''' <summary>
  ''' The check for Nothing makes calls on a counter that was never created do nothing.
  ''' </summary>
  Public Sub UpdatePingTime(piPingTime As Integer)
    If moPingTime IsNot Nothing Then
      moPingTime.Value = piPingTime
    End If
  End Sub

  Public Sub IncrementMarketUpdates()
    If moMarketUpdates IsNot Nothing Then
      moMarketUpdates.Increment()
    End If
  End Sub

  Public Sub IncrementAccountUpdates()
    If moAccountUpdates IsNot Nothing Then
      moAccountUpdates.Increment()
    End If
  End Sub

  Public Sub IncrementOrderUpdates()
    If moOrderUpdates IsNot Nothing Then
      moOrderUpdates.Increment()
    End If
  End Sub


  Public Sub IncrementAccountCount()
    If moAccountCount IsNot Nothing Then
      moAccountCount.Increment()
    End If
  End Sub

  Public Sub DecrementAccountCount()
    If moAccountCount IsNot Nothing Then
      moAccountCount.Decrement()
    End If
  End Sub

  Public Sub IncrementMarketLoaded()
    If moMarketLoaded IsNot Nothing Then
      moMarketLoaded.Increment()
    End If
  End Sub

  Public Sub IncrementMarketDetails()
    If moMarketDetails IsNot Nothing Then
      moMarketDetails.Increment()
    End If
  End Sub

  Public Sub IncrementMarketCount()
    If moMarketCount IsNot Nothing Then
      moMarketCount.Increment()
    End If
  End Sub

  Public Sub DecrementMarketCount()
    If moMarketCount IsNot Nothing Then
      moMarketCount.Decrement()
    End If
  End Sub

  ''' <summary>
  ''' Keeps only the latest speed for each response kind, ignores other kinds and swallows any
  ''' exception.
  ''' </summary>
  Public Sub UpdateOrderSpeed(plSpeed As Long, psExchangeID As String, penResponse As ResponsePending)
    Try
      Select Case penResponse
        Case ResponsePending.Submission
          moOrderSubmissionSpeed.Value = plSpeed
        Case ResponsePending.Revision
          moOrderRevisionSpeed.Value = plSpeed
        Case ResponsePending.Cancel
          moOrderPullSpeed.Value = plSpeed
      End Select
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Stays 0 until the second sampling pass and is capped at 100.
  ''' </summary>
  Public ReadOnly Property CPUUsage() As Integer
    Get
      Return miCPUUsage
    End Get
  End Property

  Private Sub StartCPU()
    Try
      moProcess = Process.GetCurrentProcess
      ' A missing, non-numeric or non-positive value keeps the default of one processor.
      Dim sCount As String = System.Environment.GetEnvironmentVariable("NUMBER_OF_PROCESSORS")
      If IsNumeric(sCount) Then
        If CInt(sCount) > 0 Then
          miNumberOfProcessors = CInt(sCount)
        End If
      End If

      ' Setting the start time before the thread starts means the first pass runs about miTimer
      ' after construction.
      mdLastTimer = HighResolutionDateTime.Now
      moCPUThread = ThreadUtil.CreateThread(AddressOf OnCPUThread, "Performance::Performance")
      moCPUThread.Start()
    Catch ex As Exception
      Trace.WriteLine("Performance::StartCPU Error: " & ex.ToString, "Warning")
    End Try
  End Sub

  Private Sub StopCPU()
    mbStopping = True
    ThreadUtil.StopThread(moCPUThread)
  End Sub

  Private Sub OnCPUThread()
    Try
      Do While Not mbStopping
        ' The loop polls every 100 ms but does real work only once the interval has elapsed since
        ' the last CPU reading.
        If HighResolutionDateTime.Now >= mdLastTimer.AddMilliseconds(miTimer) Then
          Try
            Dim sStatus As String = "T4APIPlus"
            moProcess.Refresh()

            Dim tNewCPU As TimeSpan = moProcess.TotalProcessorTime
            ' The first pass only records the processor-time baseline and jumps past the CPU
            ' calculation. Because mdLastTimer is not advanced on that pass, the next pass about
            ' 100 ms later also runs.
            If mtLastCPUTicks.Ticks = 0 Then mtLastCPUTicks = tNewCPU : GoTo SkipCPU
            ' Takes processor milliseconds times 100, divides by wall-clock milliseconds, rounds,
            ' then divides by the processor count. For example, 800 ms over 1000 ms gives 80.5,
            ' which rounds to 80, and on 4 processors that becomes 20.
            Dim iNewCPU As Integer = CInt((CInt(tNewCPU.Subtract(mtLastCPUTicks).TotalMilliseconds * 100 / Math.Max(1.0, HighResolutionDateTime.Now.Subtract(mdLastTimer).TotalMilliseconds) + 0.5)) / miNumberOfProcessors)
            mdLastTimer = HighResolutionDateTime.Now
            miCPUUsage = Math.Min(100, iNewCPU)

            mtLastCPUTicks = tNewCPU
            ' Flags a warning once usage reaches one processor's full share, for example 25 or
            ' more on 4 processors.
            If miCPUUsage >= 100 / miNumberOfProcessors Then
              sStatus = "Warning"
            End If

SkipCPU:
            ' The working set converted to mebibytes.
            mlMemUsage = CLng(moProcess.WorkingSet64 / 1048576)

            ' Builds text such as "GCMem: 12mb, GCGen0: 40, GCGen1: 3" with one collection count
            ' per GC generation.
            Dim sGC As String = String.Format("GCMem: {0:#,###,##0}mb", GC.GetTotalMemory(False) / 1048576)
            For iGen As Integer = 0 To GC.MaxGeneration
              sGC = String.Format("{0}, GCGen{1}: {2}", sGC, iGen, GC.CollectionCount(iGen))
            Next
            Dim dRemoteTime As Date = Me.Host.RemoteTime
            ' The per-pass trace is written only when no debugger is attached and performance
            ' tracing is on. It uses sStatus as its category, so high CPU is tagged "Warning".
            If Not System.Diagnostics.Debugger.IsAttached Then
              If Tracing.TracePerformance Then
                Trace.WriteLine(String.Format("Performance::OnCPUThread RemoteTime: {3:o} CPU Usage: [{0}%], Memory Usage: {1:#,###,##0}mb, {2}", miCPUUsage, mlMemUsage, sGC, dRemoteTime), sStatus)
              End If
            End If
            ' One sample per pass, so Rate counters give growth over roughly one second.
            moPingTime.NextSample()
            moMarketCount.NextSample()
            moMarketLoaded.NextSample()
            moMarketDetails.NextSample()
            moMarketUpdates.NextSample()
            moAccountCount.NextSample()
            moAccountUpdates.NextSample()
            moOrderUpdates.NextSample()
            moOrderSubmissionSpeed.NextSample()
            moOrderRevisionSpeed.NextSample()
            moOrderPullSpeed.NextSample()


            ' Every minute the current statistics are traced if tracing is on.
            If mdLastSave.AddMinutes(1) <= HighResolutionDateTime.Now Then
              If Tracing.TracePerformance Then
                Dim sText As String = "Performance::OnCPUThread" & vbCrLf
                sText &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moPingTime.Name, moPingTime.Instance, moPingTime.Sample, moPingTime.HighValue, moPingTime.LowValue, moPingTime.Average, vbCrLf)
                sText &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moMarketCount.Name, moMarketCount.Instance, moMarketCount.Sample, moMarketCount.HighValue, moMarketCount.LowValue, moMarketCount.Average, vbCrLf)
                sText &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moMarketLoaded.Name, moMarketLoaded.Instance, moMarketLoaded.Sample, moMarketLoaded.HighValue, moMarketLoaded.LowValue, moMarketLoaded.Average, vbCrLf)
                sText &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moMarketDetails.Name, moMarketDetails.Instance, moMarketDetails.Sample, moMarketDetails.HighValue, moMarketDetails.LowValue, moMarketDetails.Average, vbCrLf)
                sText &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moMarketUpdates.Name, moMarketUpdates.Instance, moMarketUpdates.Sample, moMarketUpdates.HighValue, moMarketUpdates.LowValue, moMarketUpdates.Average, vbCrLf)
                sText &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moAccountCount.Name, moAccountCount.Instance, moAccountCount.Sample, moAccountCount.HighValue, moAccountCount.LowValue, moAccountCount.Average, vbCrLf)
                sText &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moAccountUpdates.Name, moAccountUpdates.Instance, moAccountUpdates.Sample, moAccountUpdates.HighValue, moAccountUpdates.LowValue, moAccountUpdates.Average, vbCrLf)
                sText &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moOrderUpdates.Name, moOrderUpdates.Instance, moOrderUpdates.Sample, moOrderUpdates.HighValue, moOrderUpdates.LowValue, moOrderUpdates.Average, vbCrLf)
                sText &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moOrderSubmissionSpeed.Name, moOrderSubmissionSpeed.Instance, moOrderSubmissionSpeed.Sample, moOrderSubmissionSpeed.HighValue, moOrderSubmissionSpeed.LowValue, moOrderSubmissionSpeed.Average, vbCrLf)
                sText &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moOrderRevisionSpeed.Name, moOrderRevisionSpeed.Instance, moOrderRevisionSpeed.Sample, moOrderRevisionSpeed.HighValue, moOrderRevisionSpeed.LowValue, moOrderRevisionSpeed.Average, vbCrLf)
                sText &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moOrderPullSpeed.Name, moOrderPullSpeed.Instance, moOrderPullSpeed.Sample, moOrderPullSpeed.HighValue, moOrderPullSpeed.LowValue, moOrderPullSpeed.Average, vbCrLf)
                Trace.WriteLine(sText)
              End If

              ' The reset runs whether or not tracing is on, so high, low and average always cover
              ' about the last minute.
              moPingTime.ResetHighLow()
              moMarketCount.ResetHighLow()
              moMarketLoaded.ResetHighLow()
              moMarketDetails.ResetHighLow()
              moMarketUpdates.ResetHighLow()
              moAccountCount.ResetHighLow()
              moAccountUpdates.ResetHighLow()
              moOrderUpdates.ResetHighLow()
              moOrderSubmissionSpeed.ResetHighLow()
              moOrderRevisionSpeed.ResetHighLow()
              moOrderPullSpeed.ResetHighLow()

              mdLastSave = HighResolutionDateTime.Now
            End If
          Catch ex As Exception
            ' Only the first failure is logged. Exit Do then ends sampling for the rest of the
            ' object's life, leaving CPUUsage at its last value.
            If Not mbCPUErrorLogged Then
              mbCPUErrorLogged = True
              Trace.WriteLine("Performance::OnCPUThread Error: " & ex.ToString, "Warning")
            End If
            Exit Do
          End Try
        End If
        ' The polling interval. It also bounds how quickly a stop request is noticed.
        Thread.Sleep(100)
      Loop
    Catch ex As Exception
      Trace.WriteLine("Performance::OnCPUThread Error: " & ex.ToString, "Error")
    Finally
      ' Cleared however the loop ends, whether by stop, error or exit.
      moCPUThread = Nothing
    End Try
  End Sub

#End Region

End Class
