' Publishes streaming and messaging statistics as .NET event counters. Each of the three event
' sources exposes one shared Log instance. The receiving code calls MessageReceived for each
' message, and on the streaming source also ReportMessagePack and Disconnect. The counters created
' in the constructors read the updated fields whenever a listener polls them. Totals are kept with
' Interlocked, sizes as exponential moving averages weighted 0.1, and per-message-type counters
' are created the first time a type is seen.
Imports System.Diagnostics.Tracing

<EventSource(Name:="AccountData-Streaming-Diagnostics")>
Public Class AccountDataStreamingDiagnostics
    Inherits EventSource

    ''' <summary>
    ''' The one shared instance the receiving code reports to; every counter below is registered on
    ''' it in the constructor.
    ''' </summary>
    Public Shared ReadOnly Log As New AccountDataStreamingDiagnostics

    Private _totalMessagesReceived As Long = 0
    Private ReadOnly _messagesReceivedCounter As PollingCounter
    Private ReadOnly _messageReceiveRateCounter As IncrementingEventCounter
    Private _minMessageSize As Long = 0
    Private _maxMessageSize As Long = 0
    Private _avgMessageSize As Double = 0
    ''' <summary>
    ''' Weight of the newest sample in the moving average: starting from 0, a 1000-byte message
    ''' gives 100 and a second gives 190, so the average climbs toward the typical size over a few
    ''' dozen messages.
    ''' </summary>
    Private _avgMessageSizeAlpha As Double = 0.1
    ''' <summary>
    ''' Guards the average, minimum and maximum together, so the three size fields change as one
    ''' step per message.
    ''' </summary>
    Private ReadOnly _messageSizeLock As New Object

    Private ReadOnly _averageMessageSizeCounter As PollingCounter
    Private ReadOnly _minMessageSizeCounter As PollingCounter
    Private ReadOnly _maxMessageSizeCounter As PollingCounter

    Private _totalBytesReceived As Long = 0
    Private ReadOnly _bytesReceivedCounter As PollingCounter
    Private ReadOnly _bytesReceivedRateCounter As IncrementingEventCounter

    Private ReadOnly _disconnectsCounter As IncrementingEventCounter

    Private _avgMessagePack As Double
    Private _avgMessagePackAlpha As Double = 0.1
    Private ReadOnly _avgMessagePackCounter As PollingCounter
    Private _avgMessagePacked As Double
    Private _avgMessagePackedAlpha As Double = 0.1
    Private ReadOnly _avgMessagePackedCounter As PollingCounter
    Private _avgMessagePackedSize As Double = 0
    Private _avgMessagePackedSizeAlpha As Double = 0.1
    Private ReadOnly _avgMessagePackedSizeCounter As PollingCounter

    Public Sub New()
        ' Each PollingCounter calls its lambda when a listener polls and reports the field's
        ' current value, while each IncrementingEventCounter reports the sum of Increment calls
        ' made during that interval, so the rate counters show per-interval amounts rather than
        ' totals.
        _messagesReceivedCounter = New PollingCounter("total-messages-received", Me, Function() _totalMessagesReceived) With {.DisplayName = "Messages Received (Total)", .DisplayUnits = "Messages"}
        _messageReceiveRateCounter = New IncrementingEventCounter("message-receive-rate", Me) With {.DisplayName = "Messages Received (Rate)", .DisplayUnits = "messages"}
        _averageMessageSizeCounter = New PollingCounter("average-message-size", Me, Function() _avgMessageSize) With {.DisplayName = "Message Size (Avg)"}
        _minMessageSizeCounter = New PollingCounter("min-message-size", Me, Function() _minMessageSize) With {.DisplayName = "Message Size (Min)", .DisplayUnits = "bytes"}
        _maxMessageSizeCounter = New PollingCounter("max-message-size", Me, Function() _maxMessageSize) With {.DisplayName = "Message Size (Max)", .DisplayUnits = "bytes"}
        _bytesReceivedCounter = New PollingCounter("total-bytes-received", Me, Function() _totalBytesReceived) With {.DisplayName = "Bytes Received", .DisplayUnits = "Bytes"}
        _bytesReceivedRateCounter = New IncrementingEventCounter("bytes-received-rate", Me) With {.DisplayName = "Bytes Received (Rate)", .DisplayUnits = "Bytes"}
        _disconnectsCounter = New IncrementingEventCounter("disconnects", Me) With {.DisplayName = "Disconnects"}
        _avgMessagePackCounter = New PollingCounter("average-message-pack", Me, Function() _avgMessagePack) With {.DisplayName = "Pack Count (Avg)"}
        _avgMessagePackedCounter = New PollingCounter("average-message-packed-count", Me, Function() _avgMessagePacked) With {.DisplayName = "Packed Count (Avg)"}
        _avgMessagePackedSizeCounter = New PollingCounter("average-message-packed-size", Me, Function() _avgMessagePackedSize) With {.DisplayName = "Packed Size (Avg)"}
    End Sub

    ''' <summary>
    ''' Called once per received message with its size in bytes; updates the totals, the rates and
    ''' the size statistics.
    ''' </summary>
    Public Sub MessageReceived(size As Integer)
        ' Interlocked keeps the 64-bit totals exact when several threads report at once.
        System.Threading.Interlocked.Increment(_totalMessagesReceived)
        _messageReceiveRateCounter.Increment(1)

        System.Threading.Interlocked.Add(_totalBytesReceived, size)
        _bytesReceivedRateCounter.Increment(size)

        SyncLock _messageSizeLock
            _avgMessageSize = _avgMessageSizeAlpha * size + (1 - _avgMessageSizeAlpha) * _avgMessageSize
            ' A stored minimum of 0 stands for no message yet, so the first size is taken as is
            ' and after that the smaller value wins: 0 then 500 gives 500, and a later 300 gives
            ' 300.
            _minMessageSize = CLng(IIf(_minMessageSize = 0, size, Math.Min(size, _minMessageSize)))
            _maxMessageSize = Math.Max(size, _maxMessageSize)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Folds one pack into three moving averages: the pack count over every call, and the count and
    ''' byte size over packs holding more than one message.
    ''' </summary>
    Public Sub ReportMessagePack(packCount As Integer, packSize As Integer)
        _avgMessagePack = _avgMessagePackAlpha * packCount + (1 - _avgMessagePackAlpha) * _avgMessagePack
        ' Packs with a count of 1 are left out here, so a run of them pulls the first average
        ' toward 1 but leaves these two averages unchanged.
        If packCount > 1 Then
            _avgMessagePacked = _avgMessagePackedAlpha * packCount + (1 - _avgMessagePackedAlpha) * _avgMessagePacked
            _avgMessagePackedSize = _avgMessagePackedSizeAlpha * packSize + (1 - _avgMessagePackedSizeAlpha) * _avgMessagePackedSize
        End If
    End Sub

    ''' <summary>
    ''' Counts one disconnect; the counter reports how many occurred in each polling interval.
    ''' </summary>
    Public Sub Disconnect()
        _disconnectsCounter.Increment(1)
    End Sub
End Class

<EventSource(Name:="AccountData-Streaming-MessageType-Diagnostics")>
Public Class AccountDataStreamingMessageTypeDiagnostics
    Inherits EventSource

    Public Shared ReadOnly Log As New AccountDataStreamingMessageTypeDiagnostics

    ''' <summary>
    ''' Counter sets keyed by the numeric message type, created on first use.
    ''' </summary>
    Private ReadOnly _messageTypeCounters As New Concurrent.ConcurrentDictionary(Of Long, MessageTypeCounters)

    ''' <summary>
    ''' Finds or creates the counter set for the type, then adds one message and folds its size into
    ''' that type's moving average.
    ''' </summary>
    Public Sub MessageReceived(messageTypeValue As Long, size As Integer)
        Dim counters As MessageTypeCounters = Nothing
        ' The lock-free lookup serves every message after the first of a type, so only a newly
        ' seen type enters the lock.
        If Not _messageTypeCounters.TryGetValue(messageTypeValue, counters) Then
            ' GetOrAdd alone can run its factory more than once under contention, which would
            ' register counters with the same name twice on this source; the lock keeps creation
            ' to one factory call per type.
            SyncLock _messageTypeCounters
                counters = _messageTypeCounters.GetOrAdd(messageTypeValue, Function()
                                                                           Dim result = New MessageTypeCounters()

                                                                           ' The enum conversion only supplies the type's name
                                                                           ' for the display text.
                                                                           Dim messageType As Messages.MessageType = CType(messageTypeValue, Messages.MessageType)

                                                                           ' The lambdas capture result, so each poll reads
                                                                           ' that type's own fields; the value is right-aligned
                                                                           ' to four characters and lettered (a) to (c) so a
                                                                           ' type's three counters line up together.
                                                                           result.TotalMessagesCounter = New PollingCounter($"total-messages-{messageTypeValue}", Me, Function() result.TotalMessages) With {.DisplayName = $"{messageTypeValue,4} - (a) Total Messages  [{messageType}]", .DisplayUnits = "Messages"}
                                                                           result.MessageRateCounter = New IncrementingEventCounter($"message-receive-rate-{messageTypeValue}", Me) With {.DisplayName = $"{messageTypeValue,4} - (b) Receive Rate", .DisplayUnits = "Messages/s"}
                                                                           result.AverageSizeCounter = New PollingCounter($"average-message-size-{messageTypeValue}", Me, Function() result.AverageSize) With {.DisplayName = $"{messageTypeValue,4} - (c) Average Size", .DisplayUnits = "Bytes"}

                                                                           Return result
                                                                       End Function)
            End SyncLock
        End If

        Threading.Interlocked.Increment(counters.TotalMessages)
        counters.MessageRateCounter.Increment(1)

        ' Same 0.1 weight as the other averages, so each type's average also starts at 0 and
        ' climbs toward its typical size.
        Dim alpha As Double = 0.1
        counters.AverageSize = alpha * size + (1 - alpha) * counters.AverageSize
    End Sub

    ''' <summary>
    ''' Holds one type's running values and keeps its counters referenced for as long as the
    ''' dictionary holds it.
    ''' </summary>
    Private Class MessageTypeCounters

        Public TotalMessages As Long = 0
        Public TotalMessagesCounter As PollingCounter

        Public MessageRateCounter As IncrementingEventCounter

        Public AverageSize As Double = 0
        Public AverageSizeCounter As PollingCounter
    End Class
End Class

''' <summary>
''' Same message, byte and size statistics as the streaming source under a separate source name,
''' without the pack and disconnect counters.
''' </summary>
<EventSource(Name:="Host-Messaging-Diagnostics")>
Public Class HostMessagingDiagnostics
    Inherits EventSource

    Public Shared ReadOnly Log As New HostMessagingDiagnostics

    Private _totalMessagesReceived As Long = 0
    Private ReadOnly _messagesReceivedCounter As PollingCounter
    Private ReadOnly _messageReceiveRateCounter As IncrementingEventCounter
    Private _minMessageSize As Long = 0
    Private _maxMessageSize As Long = 0
    Private _avgMessageSize As Double = 0
    Private _avgMessageSizeAlpha As Double = 0.1

    Private ReadOnly _averageMessageSizeCounter As PollingCounter
    Private ReadOnly _minMessageSizeCounter As PollingCounter
    Private ReadOnly _maxMessageSizeCounter As PollingCounter

    Private _totalBytesReceived As Long = 0
    Private ReadOnly _bytesReceivedCounter As PollingCounter
    Private ReadOnly _bytesReceivedRateCounter As IncrementingEventCounter

    Public Sub New()
        _messagesReceivedCounter = New PollingCounter("total-messages-received", Me, Function() _totalMessagesReceived) With {.DisplayName = "Messages Received (Total)", .DisplayUnits = "Messages"}
        _messageReceiveRateCounter = New IncrementingEventCounter("message-receive-rate", Me) With {.DisplayName = "Messages Received (Rate)", .DisplayUnits = "messages"}
        _averageMessageSizeCounter = New PollingCounter("average-message-size", Me, Function() _avgMessageSize) With {.DisplayName = "Message Size (Avg)"}
        _minMessageSizeCounter = New PollingCounter("min-message-size", Me, Function() _minMessageSize) With {.DisplayName = "Message Size (Min)", .DisplayUnits = "bytes"}
        _maxMessageSizeCounter = New PollingCounter("max-message-size", Me, Function() _maxMessageSize) With {.DisplayName = "Message Size (Max)", .DisplayUnits = "bytes"}
        _bytesReceivedCounter = New PollingCounter("total-bytes-received", Me, Function() _totalBytesReceived) With {.DisplayName = "Bytes Received", .DisplayUnits = "Bytes"}
        _bytesReceivedRateCounter = New IncrementingEventCounter("bytes-received-rate", Me) With {.DisplayName = "Bytes Received (Rate)", .DisplayUnits = "Bytes"}
    End Sub

    Public Sub MessageReceived(size As Integer)
        System.Threading.Interlocked.Increment(_totalMessagesReceived)
        _messageReceiveRateCounter.Increment(1)

        System.Threading.Interlocked.Add(_totalBytesReceived, size)
        _bytesReceivedRateCounter.Increment(size)

        _avgMessageSize = _avgMessageSizeAlpha * size + (1 - _avgMessageSizeAlpha) * _avgMessageSize
        ' As in the streaming source, 0 marks a minimum not yet set, so the first message's size
        ' is taken directly.
        _minMessageSize = CLng(IIf(_minMessageSize = 0, size, Math.Min(size, _minMessageSize)))
        _maxMessageSize = Math.Max(size, _maxMessageSize)
    End Sub
End Class
