''' <summary>
''' Base for queues that collect messages of type T and hand them in batches to a callback supplied
''' at construction. Subclasses own the storage and the delivery, and they implement the priority
''' overloads of Enqueue and EnqueueRange. The one-argument overloads forward to those with priority
''' 0. A SyncController named after the queue is shared with subclasses for their locking. An
''' optional Threading.Timer re-enqueues one fixed message on a schedule: StartTimer replaces any
''' running timer, and StopTimer, Dispose and JoinAndDispose all tear it down through DisposeTimer.
''' </summary>
Public MustInherit Class EventQueue(Of T)
  Implements IDisposable

  Public Delegate Sub OnMessages(ByVal poMsgs As IEnumerable(Of T))

  Public ReadOnly Name As String
  Protected ReadOnly moCallbacks As OnMessages
  Protected ReadOnly SyncCtl As SyncController
  Private moTimer As Threading.Timer


  '=======================================================
  Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)
    ' Rejecting a missing callback here lets every subclass invoke moCallbacks without a null
    ' check.
    If poCallbacks Is Nothing Then Throw New Exception("Callback cannot be Nothing")

    moCallbacks = poCallbacks
    Name = psName
    SyncCtl = New SyncController(String.Format("EventQueue-{0}", Name))
  End Sub

  '=======================================================
  Public Overridable Sub JoinAndDispose()
    DisposeTimer()
  End Sub

  '=======================================================
  Public Overridable Sub Dispose() Implements IDisposable.Dispose
    DisposeTimer()
  End Sub

  '=======================================================
  Private Sub DisposeTimer()
    ' Errors from disposing the timer are swallowed, so callers of DisposeTimer go on to their own
    ' shutdown steps.
    Try
      If Not moTimer Is Nothing Then
        moTimer.Dispose()
        moTimer = Nothing
      End If
    Catch ex As Exception
    End Try
  End Sub

  '=======================================================
  Public Overloads Sub Enqueue(ByVal poMsg As T)
    Enqueue(poMsg, 0)
  End Sub

  '=======================================================
  Public MustOverride Overloads Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)

  '=======================================================
  Public Overloads Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T))
    EnqueueRange(poMsgs, 0)
  End Sub

  '=======================================================
  Public MustOverride Overloads Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T), ByVal piPriority As Integer)

  '=======================================================
  Public MustOverride ReadOnly Property Count() As Integer

  '=======================================================
  Public Sub StartTimer(ByVal piDueTime As Integer, ByVal piPeriod As Integer, ByVal poMsg As T)
    If Not moTimer Is Nothing Then DisposeTimer()
    ' Each tick enqueues the same captured message at priority 0 from a thread-pool thread, so
    ' subclass Enqueue must handle concurrent callers; the state argument is unused. For example,
    ' StartTimer(1000, 5000, m) enqueues m after one second and then every five seconds.
    moTimer = New Threading.Timer(New Threading.TimerCallback(Sub(o) Enqueue(poMsg)), CObj(poMsg), piDueTime, piPeriod)
  End Sub

  '=======================================================
  Public Sub StopTimer()
    DisposeTimer()
  End Sub

End Class
