' Publishes connection-level statistics on received messages as EventSource counters that a
' listener reads once per polling interval. Callers report through the shared Log instance,
' calling MessageReceived once per message and Disconnect once per disconnect. The polling
' counters read totals, minimum, maximum and a moving average of size straight from fields. The
' incrementing counters sum what was added during each interval. Totals change through
' Interlocked, and the average gives a weight of 0.1 to each new size.
Imports System.Diagnostics.Tracing
Imports System.Threading

''' <summary>
''' Diagnostic tracking for market data streaming
''' </summary>
<EventSource(Name:="UH-Connection-Diagnostics")>
Public Class UHConnectionDiagnostics
    Inherits EventSource

    ''' <summary>
    ''' Shared instance that every caller reports through; the constructor registers its counters.
    ''' </summary>
    Public Shared ReadOnly Log As New UHConnectionDiagnostics()

#Region "Message Counting - Fields"

    ''' <summary>
    ''' Changed only through Interlocked and read by the total-messages polling counter.
    ''' </summary>
    Dim _totalMessagesReceived As Long = 0

    ''' <summary>
    ''' Counters
    ''' </summary>
    Private ReadOnly _messagesReceivedCounter As PollingCounter
    ''' <summary>
    ''' Sums the increments made in each interval, so it shows messages per interval.
    ''' </summary>
    Private ReadOnly _messageReceiveRateCounter As IncrementingEventCounter


#End Region
#Region "Message Size Tracking"
    ''' <summary>
    ''' 0 means that no size has been seen yet; MessageReceived then takes the next size as it is.
    ''' </summary>
    Dim _minMessageSize As Long = 0
    Dim _maxMessageSize As Long = 0
    Dim _avgMessageSize As Double = 0
    ''' <summary>
    ''' Weight of the newest size in the moving average, with 0.9 left on the previous value.
    ''' </summary>
    Dim _avgMessageSizeAlpha As Double = 0.1
    Private ReadOnly _averageMessageSizeCounter As PollingCounter
    Private ReadOnly _minMessageSizeCounter As PollingCounter
    Private ReadOnly _maxMessageSizeCounter As PollingCounter
#End Region
#Region "Bytes Counters"
    Dim _totalBytesReceived As Long = 0
    Private ReadOnly _bytesReceivedCounter As PollingCounter
    Private ReadOnly _bytesReceivedRateCounter As IncrementingEventCounter
#End Region
#Region "Disconnect Counts"
    Private ReadOnly _disconnectsCounter As IncrementingEventCounter
#End Region

    ''' <summary>
    ''' The polling counters capture lambdas over the fields and read them at each poll, while the
    ''' incrementing counters rely on Increment calls.
    ''' </summary>
    Public Sub New()
        _messagesReceivedCounter = New PollingCounter("total-messages-received",
                                                      Me,
                                                      Function() _totalMessagesReceived) With
                                                          {.DisplayName = "Messages Received (Total)",
                                                           .DisplayUnits = "Messages"}

        _messageReceiveRateCounter = New IncrementingEventCounter("message-receive-rate", Me) With
                                         {.DisplayName = "Messages Received (Rate)",
                                          .DisplayUnits = "messages"}

        _averageMessageSizeCounter = New PollingCounter("average-message-size",
                                                        Me,
                                                        Function() _avgMessageSize) With {.DisplayName = "Message Size (Avg)"}
        _minMessageSizeCounter = New PollingCounter("min-message-size",
                                                    Me,
                                                    Function() _minMessageSize) With
                                                        {.DisplayName = "Message Size (Min)",
                                                         .DisplayUnits = "bytes"}
        _maxMessageSizeCounter = New PollingCounter("max-message-size",
                                                    Me,
                                                    Function() _maxMessageSize) With
                                                        {.DisplayName = "Message Size (Max)",
                                                         .DisplayUnits = "bytes"}
        _bytesReceivedCounter = New PollingCounter("total-bytes-received",
                                                   Me,
                                                   Function() _totalBytesReceived) With
                                                       {.DisplayName = "Bytes Received",
                                                        .DisplayUnits = "Bytes"}
        _bytesReceivedRateCounter = New IncrementingEventCounter("bytes-received-rate", Me) With
                                        {.DisplayName = "Bytes Received (Rate)",
                                         .DisplayUnits = "Bytes"}

        _disconnectsCounter = New IncrementingEventCounter("disconnects", Me) With
                                  {.DisplayName = "Disconnects"}


    End Sub


    ''' <summary>
    ''' Call once per received message with its size in bytes; totals use Interlocked, and the
    ''' average, min and max are assigned directly.
    ''' </summary>
    Public Sub MessageReceived(size As Integer)
        Interlocked.Increment(_totalMessagesReceived)
        _messageReceiveRateCounter.Increment(1)

        Interlocked.Add(_totalBytesReceived, size)
        ' Adds this message's bytes to the current interval's sum, so the counter shows bytes per
        ' interval.
        _bytesReceivedRateCounter.Increment(size)
        ' Starting from 0, 50-byte messages move the average to 5, then 9.5, then 13.55.
        _avgMessageSize = _avgMessageSizeAlpha * size + (1 - _avgMessageSizeAlpha) * _avgMessageSize
        ' IIf evaluates both branches and returns Object, which is converted back to Long; sizes
        ' 90 then 60 give 90 then 60, and a size of 0 keeps the field at 0 so the next size is
        ' taken as it is.
        _minMessageSize = IIf(_minMessageSize = 0, size, Math.Min(size, _minMessageSize))
        ' Because the max starts at 0, the first positive size sets it.
        _maxMessageSize = Math.Max(size, _maxMessageSize)

    End Sub

    ''' <summary>
    ''' Each call adds 1 to the disconnects reported for the current interval.
    ''' </summary>
    Public Sub Disconnect()
        _disconnectsCounter.Increment(1)
    End Sub
End Class
