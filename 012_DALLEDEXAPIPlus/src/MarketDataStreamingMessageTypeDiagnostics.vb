' Keeps inbound message statistics separately for each message type number, as EventSource
' counters created the first time each type is reported. MessageReceived looks up or creates the
' entry for a type, counts the message and updates that type's moving average of size. Each entry
' holds its own values and the counters that read them, so a listener sees three counters per type
' that has appeared. The dictionary of entries only grows, and it is the state shared by all
' callers of the Log instance.
Imports System.Collections.Concurrent
Imports System.Diagnostics.Tracing
Imports System.Threading
Imports DALLEDEX.Messages

''' <summary>
''' Inbound message statistics by message type
''' </summary>
<EventSource(Name:="MarketData-Streaming-MessageType-Diagnostics")>
Public Class MarketDataStreamingMessageTypeDiagnostics
    Inherits EventSource
    ''' <summary>
    ''' Shared instance that callers report through; counters for a type exist only after that type
    ''' has first been reported here.
    ''' </summary>
    Public Shared ReadOnly Log As New MarketDataStreamingMessageTypeDiagnostics

    ''' <summary>
    ''' Keep track of counters as API message types
    ''' come further
    ''' </summary>
    Private ReadOnly _messageTypeCounters As New ConcurrentDictionary(Of Long, MessageTypeCounters)

    ''' <summary>
    ''' Holds one type's values together with its counters; the polling counters capture this
    ''' object, so updating its fields is all that is needed for them to report.
    ''' </summary>
    Private Class MessageTypeCounters

        ''' <summary>
        ''' Changed only through Interlocked in MessageReceived and read by TotalMessagesCounter.
        ''' </summary>
        Public TotalMessages As Long = 0
        Public TotalMessagesCounter As PollingCounter
        Public MessageRateCounter As IncrementingEventCounter

        ''' <summary>
        ''' Moving average that gives 0.1 weight to each new size, starting from 0.
        ''' </summary>
        Public AverageSize As Double = 0
        Public AverageSizeCounter As PollingCounter
    End Class

    ''' <summary>
    ''' Call once per message with its type number and size in bytes; any Long is accepted, and each
    ''' new value adds three counters.
    ''' </summary>
    Public Sub MessageReceived(messageTypeValue As Long,
                               size As Integer)

        ' ConcurrentDictionary alone may run this factory more than once under concurrent first
        ' calls for the same type; the lock, taken only for a type not seen yet, makes it run once
        ' per type.
        Dim mtc As MessageTypeCounters = Nothing
        ' After this block mtc is always set, either by this lookup or by GetOrAdd inside the
        ' lock.
        If Not _messageTypeCounters.TryGetValue(messageTypeValue, mtc) Then
        SyncLock _messageTypeCounters
        ' GetOrAdd checks the key again inside the lock, so two threads that both missed the
        ' lookup above end up with the same entry.
        mtc = _messageTypeCounters.GetOrAdd(messageTypeValue, Function(t)
                                                                                              ' Counter names embed the type number, so type 5
                                                                                              ' gives total-messages-5, message-receive-rate-5 and
                                                                                              ' average-message-size-5, and {value,4} right-aligns
                                                                                              ' the number in display names, as in "   5 - (a)
                                                                                              ' Total Messages".
                                                                                              Dim stats As New MessageTypeCounters
                                                                                              ' The enum conversion only feeds the display name; a
                                                                                              ' value with no named member formats as its number.
                                                                                              Dim mt As MessageType = messageTypeValue

                                                                                              ' Total Messages
                                                                                              stats.TotalMessagesCounter =
                                                                                                  New PollingCounter($"total-messages-{messageTypeValue}",
                                                                                                                     Me,
                                                                                                                     Function() stats.TotalMessages) With
                                                                                                                         {.DisplayName = $"{messageTypeValue,4} - (a) Total Messages  [{mt}]",
                                                                                                                          .DisplayUnits = "Messages"}
                                                                                              ' Message Rate 
                                                                                              stats.MessageRateCounter =
                                                                                                  New IncrementingEventCounter($"message-receive-rate-{messageTypeValue}", Me) With
                                                                                                          {.DisplayName = $"{messageTypeValue,4} - (b) Receive Rate",
                                                                                                           .DisplayUnits = "Messages/s"}

                                                                                              ' Average Sizes
                                                                                              stats.AverageSizeCounter =
                                                                                                  New PollingCounter($"average-message-size-{messageTypeValue}",
                                                                                                                     Me,
                                                                                                                     Function() stats.AverageSize) With _
                                                                                                                         {.DisplayName = $"{messageTypeValue,4} - (c) Average Size",
                                                                                                                          .DisplayUnits = "Bytes"}
                                                                                              ' The entry returned here is the one GetOrAdd stores
                                                                                              ' and returns for this type from then on.
                                                                                              Return stats
                                                                                          End Function)
        End SyncLock
        End If

        ' Total Messages
        Interlocked.Increment(mtc.TotalMessages)
        ' Increments add up within each interval, so this counter shows the type's messages per
        ' interval.
        mtc.MessageRateCounter.Increment(1)

        ' With weight 0.1 and a start of 0, sizes of 200 give 20, then 38.
        Dim alpha As Double = 0.1
        mtc.AverageSize = alpha * size + (1 - alpha) * mtc.AverageSize
    End Sub

End Class
