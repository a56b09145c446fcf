''' <summary>
''' The non-generic queue base (mirror of EventQueue(Of T)): subclasses decide which thread runs
''' the callback. This base owns only the name, the callback, the lock and the repeat timer.
''' </summary>
Public MustInherit Class EventQueue
    Implements IDisposable

    Public Delegate Sub OnMessages(ByVal poMsgs As ICollection)

    Public ReadOnly Name As String
    Protected ReadOnly moCallbacks As OnMessages
    Protected ReadOnly SyncCtl As SyncController
    Private moTimer As Threading.Timer

    Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)
        If poCallbacks Is Nothing Then Throw New Exception("Callback cannot be Nothing")

        moCallbacks = poCallbacks
        Name = psName
        SyncCtl = New SyncController(String.Format("EventQueue-{0}", Name))
    End Sub

    Public Overridable Sub JoinAndDispose()
        DisposeTimer()
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        DisposeTimer()
    End Sub

    Private Sub DisposeTimer()
        Try
            If Not moTimer Is Nothing Then
                moTimer.Dispose()
                moTimer = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public MustOverride Sub Enqueue(ByVal poMsg As Object)

    Public MustOverride Sub EnqueueRange(ByVal poMsgs As ICollection)

    Public MustOverride ReadOnly Property Count() As Integer

    ''' <summary>Enqueues poMsg after piDueTime ms and then every piPeriod ms until stopped.</summary>
    Public Sub StartTimer(ByVal piDueTime As Integer, ByVal piPeriod As Integer, ByVal poMsg As Object)
        If Not moTimer Is Nothing Then DisposeTimer()
        moTimer = New Threading.Timer(New Threading.TimerCallback(Sub(o) Enqueue(poMsg)), poMsg, piDueTime, piPeriod)
    End Sub

    Public Sub StopTimer()
        DisposeTimer()
    End Sub

End Class
