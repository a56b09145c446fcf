Imports System.Diagnostics.Tracing

''' <summary>
''' A counter whose value is read from a function each time it is sampled (net48 has no
''' System.Diagnostics.Tracing.PollingCounter). Made with the EventSource it reports for.
''' </summary>
Public Class PollingCounter
    Implements IDisposable

    Private ReadOnly mfMetric As Func(Of Double)

    Public ReadOnly Property Name As String
    Public ReadOnly Property EventSource As EventSource
    Public Property DisplayName As String
    Public Property DisplayUnits As String

    Public Sub New(ByVal name As String, ByVal eventSource As EventSource, ByVal metricProvider As Func(Of Double))
        If metricProvider Is Nothing Then Throw New ArgumentNullException(NameOf(metricProvider))
        Me.Name = name
        Me.EventSource = eventSource
        mfMetric = metricProvider
    End Sub

    ''' <summary>The current value of the metric.</summary>
    Public Function GetValue() As Double
        Return mfMetric()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>
''' A counter that is incremented as things happen and reports the amount added since it was
''' last sampled (net48 has no System.Diagnostics.Tracing.IncrementingEventCounter).
''' </summary>
Public Class IncrementingEventCounter
    Implements IDisposable

    Private ReadOnly moLock As New Object
    Private mdblTotal As Double
    Private mdblSampled As Double

    Public ReadOnly Property Name As String
    Public ReadOnly Property EventSource As EventSource
    Public Property DisplayName As String
    Public Property DisplayUnits As String

    Public Sub New(ByVal name As String, ByVal eventSource As EventSource)
        Me.Name = name
        Me.EventSource = eventSource
    End Sub

    Public Sub Increment(Optional ByVal increment As Double = 1)
        SyncLock moLock
            mdblTotal += increment
        End SyncLock
    End Sub

    ''' <summary>The amount added since the previous call.</summary>
    Public Function GetIncrement() As Double
        SyncLock moLock
            Dim ldbl As Double = mdblTotal - mdblSampled
            mdblSampled = mdblTotal
            Return ldbl
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
