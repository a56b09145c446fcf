''' <summary>
''' Relays trace, performance and port-status messages that arrive from a Host connection to
''' subscribers as .NET events, wrapping each raw message in a read-only data class. SubscribeTrace
''' sends a trace subscription message once and remembers the request, and InitialiseConnectionData
''' sends that request again on later calls. Message picks the event by MessageType and builds the
''' matching wrapper before raising it. The wrapper classes keep the message object and read its
''' fields on each property access, and TracePerformanceData creates a TracePerformanceServer for
''' each server entry on demand.
''' </summary>
Public Class PerformanceMonitor

    ''' <summary>
    ''' These events are raised only from Message, and handlers run synchronously on the thread that
    ''' called Message.
    ''' </summary>
    Public Event TraceMessage(ByVal poMessage As TraceMessageData)
    Public Event TracePerformance(ByVal poPerf As TracePerformanceData)
    Public Event TracePortStatus(ByVal poPerf As TracePortStatusData)

    ''' <summary>
    ''' Set once by the constructor and used to send subscription messages.
    ''' </summary>
    Private moHost As Host
    ''' <summary>
    ''' Remembers that a subscription was requested so InitialiseConnectionData can send it again;
    ''' nothing in this class resets it.
    ''' </summary>
    Private mbTraceSubscribed As Boolean = False

    Friend Sub New(ByVal poHost As Host)

        moHost = poHost

    End Sub

    ''' <summary>
    ''' A second call sends nothing. The flag is set before sending, so if SendMessage throws, later
    ''' calls here still send nothing, though InitialiseConnectionData will send the message again.
    ''' </summary>
    Public Sub SubscribeTrace()
        If mbTraceSubscribed = False Then
            mbTraceSubscribed = True
            Dim oMsg As New DALLEDEX.Messages.MsgTraceSubscribe
            moHost.SendMessage(oMsg, False)
        End If
    End Sub

    ''' <summary>
    ''' Sends only when SubscribeTrace ran earlier; for example, SubscribeTrace followed by two
    ''' calls here sends three MsgTraceSubscribe messages in all.
    ''' </summary>
    Friend Sub InitialiseConnectionData()
        If mbTraceSubscribed Then
            Dim oMsg As New DALLEDEX.Messages.MsgTraceSubscribe
            moHost.SendMessage(oMsg, False)
        End If
    End Sub

    Friend Sub DeInitialiseConnectionData()
    End Sub

    ''' <summary>
    ''' Message types other than the three listed are ignored without error. Each case builds a
    ''' wrapper whose constructor casts the message, so a type value paired with the wrong message
    ''' class throws InvalidCastException before any event is raised.
    ''' </summary>
    Friend Sub Message(ByVal poMessage As DALLEDEX.Messages.Message)

        Select Case poMessage.MessageType

            Case Messages.MessageType.TraceMessageMulti

                ' The message object for TraceMessageMulti must be an MsgTraceMessage, as required
                ' by the TraceMessageData cast.
                RaiseEvent TraceMessage(New TraceMessageData(poMessage))

            Case Messages.MessageType.TracePerformanceMulti

                RaiseEvent TracePerformance(New TracePerformanceData(poMessage))

            Case Messages.MessageType.TracePortStatusMulti

                RaiseEvent TracePortStatus(New TracePortStatusData(poMessage))

        End Select

    End Sub

    ''' <summary>
    ''' Writes the message as XML to whatever System.Diagnostics.Trace listeners are configured.
    ''' </summary>
    Private Sub ProcessPerformanceCounter(ByVal poMessage As DALLEDEX.Messages.Message)

        System.Diagnostics.Trace.WriteLine(poMessage.ToXML)

    End Sub

    Private Sub ProcessPerformanceUpdate(ByVal poMessage As DALLEDEX.Messages.Message)

        System.Diagnostics.Trace.WriteLine(poMessage.ToXML)

    End Sub

End Class

''' <summary>
''' Read-only view over one trace message; each property returns the wrapped message's value at the
''' time it is read.
''' </summary>
Public Class TraceMessageData
    Private moMsg As Messages.MsgTraceMessage
    Friend Sub New(ByVal poMessage As Messages.Message)
        ' DirectCast throws for a different message class, but a Nothing argument passes the cast
        ' and fails only on the first property access.
        moMsg = DirectCast(poMessage, Messages.MsgTraceMessage)
    End Sub
    Public ReadOnly Property MachineName() As String
        Get
            Return moMsg.MachineName
        End Get
    End Property
    Public ReadOnly Property Category() As String
        Get
            Return moMsg.Category
        End Get
    End Property
    Public ReadOnly Property Message() As String
        Get
            Return moMsg.Message
        End Get
    End Property
    Public ReadOnly Property MessageID() As String
        Get
            Return moMsg.MessageID
        End Get
    End Property
    Public ReadOnly Property Thread() As String
        Get
            Return moMsg.Thread
        End Get
    End Property
    Public ReadOnly Property Time() As Date
        Get
            Return moMsg.Time
        End Get
    End Property
    Public ReadOnly Property TraceFile() As String
        Get
            Return moMsg.TraceFile
        End Get
    End Property
End Class

''' <summary>
''' Per-server performance results sit in one message and are exposed through Count and an indexer.
''' </summary>
Public Class TracePerformanceData
    Private moMsg As Messages.MsgTracePerformanceMulti
    Friend Sub New(ByVal poMessage As Messages.Message)
        moMsg = DirectCast(poMessage, Messages.MsgTracePerformanceMulti)
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Return moMsg.Count
        End Get
    End Property
    ''' <summary>
    ''' Default property, so callers can write data(i). Each read builds a new wrapper, so reading
    ''' the same index twice gives two distinct objects. The index is range-checked only by moMsg's
    ''' own indexer.
    ''' </summary>
    Default Public ReadOnly Property Server(ByVal index As Integer) As TracePerformanceServer
        Get
            Return New TracePerformanceServer(moMsg(index))
        End Get
    End Property
End Class

''' <summary>
''' Properties pass the wrapped MsgTracePerformance values through unchanged, with no unit
''' conversion or rounding.
''' </summary>
Public Class TracePerformanceServer
    Private moMsg As Messages.MsgTracePerformance
    Friend Sub New(ByVal poMessage As Messages.Message)
        ' The parameter has the base Message type, so TracePerformanceData can pass its indexer
        ' result straight in, and the cast is checked here.
        moMsg = DirectCast(poMessage, Messages.MsgTracePerformance)
    End Sub
    Public ReadOnly Property MachineName() As String
        Get
            Return moMsg.MachineName
        End Get
    End Property
    Public ReadOnly Property Group() As String
        Get
            Return moMsg.Group
        End Get
    End Property
    Public ReadOnly Property AvailableMemory() As Single
        Get
            Return moMsg.AvailableMemory
        End Get
    End Property
    Public ReadOnly Property Connections() As Long
        Get
            Return moMsg.Connections
        End Get
    End Property
    Public ReadOnly Property CPUUsage() As Single
        Get
            Return moMsg.CPUUsage
        End Get
    End Property
    Public ReadOnly Property CPUFreqUsage() As Single
        Get
            Return moMsg.CPUFreqUsage
        End Get
    End Property
    Public ReadOnly Property MemoryUsage() As Single
        Get
            Return moMsg.MemoryUsage
        End Get
    End Property
    Public ReadOnly Property NICBandwidth() As Single
        Get
            Return moMsg.NICBandwidth
        End Get
    End Property
    Public ReadOnly Property NICUsage() As Single
        Get
            Return moMsg.NICUsage
        End Get
    End Property
    Public ReadOnly Property NumberOfCPUs() As Integer
        Get
            Return moMsg.NumberOfCPUs
        End Get
    End Property
    Public ReadOnly Property SystemThreads() As Single
        Get
            Return moMsg.SystemThreads
        End Get
    End Property
    Public ReadOnly Property Time() As Date
        Get
            Return moMsg.Time
        End Get
    End Property
End Class

''' <summary>
''' Snapshot of one port's traffic figures, read through from a MsgTracePortStatus.
''' </summary>
Public Class TracePortStatusData
    Private moMsg As Messages.MsgTracePortStatus
    Friend Sub New(ByVal poMessage As Messages.Message)
        moMsg = DirectCast(poMessage, Messages.MsgTracePortStatus)
    End Sub
    Public ReadOnly Property Time() As Date
        Get
            Return moMsg.Time
        End Get
    End Property
    Public ReadOnly Property InOctetsPerSecond As Long
        Get
            Return moMsg.InOctetsPerSecond
        End Get
    End Property
    Public ReadOnly Property OutOctetsPerSecond As Long
        Get
            Return moMsg.OutOctetsPerSecond
        End Get
    End Property
    ''' <summary>
    ''' The In/Out packet properties read the message's InUPacketsPerSecond and OutUPacketsPerSecond
    ''' fields, while the M-named properties below read the M fields.
    ''' </summary>
    Public ReadOnly Property InPacketsPerSecond As Long
        Get
            Return moMsg.InUPacketsPerSecond
        End Get
    End Property
    Public ReadOnly Property OutPacketsPerSecond As Long
        Get
            Return moMsg.OutUPacketsPerSecond
        End Get
    End Property
    Public ReadOnly Property InMPacketsPerSecond As Long
        Get
            Return moMsg.InMPacketsPerSecond
        End Get
    End Property
    Public ReadOnly Property OutMPacketsPerSecond As Long
        Get
            Return moMsg.OutMPacketsPerSecond
        End Get
    End Property
    Public ReadOnly Property OutQueueDropsPerSecond As Long
        Get
            Return moMsg.OutQueueDropsPerSecond
        End Get
    End Property
    Public ReadOnly Property OctetPerSecondLimit As Long
        Get
            Return moMsg.OctetPerSecondLimit
        End Get
    End Property
    Public ReadOnly Property PortName As String
        Get
            Return moMsg.PortName
        End Get
    End Property
    Public ReadOnly Property Group As String
        Get
            Return moMsg.Group
        End Get
    End Property
    ''' <summary>
    ''' Returns the message's PortStatus value directly.
    ''' </summary>
    Public ReadOnly Property PortStatus As PortStatus
        Get
            Return moMsg.PortStatus
        End Get
    End Property
End Class
