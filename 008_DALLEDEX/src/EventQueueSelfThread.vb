''' <summary>
''' Delivers queued messages to the callback directly on the thread that enqueues them, with only
''' one outstanding batch at a time; the generic class below repeats the same logic for typed
''' messages. Enqueue and EnqueueRange append under the SyncController lock. When no batch is
''' outstanding, OnAsyncThread hands over the whole pending list by invoking the callback while that
''' lock is still held. Further messages then only accumulate until the consumer calls
''' CallbackComplete, which either delivers the next batch or marks the queue idle. Dispose drops
''' undelivered messages, while JoinAndDispose waits for them to be handed over.
''' </summary>
Public Class EventQueueSelfThread
  Inherits EventQueue

  '=======================================================
  Private moList As New ArrayList
  ''' <summary>
  ''' True from the moment a batch is handed to the callback until CallbackComplete finds nothing
  ''' left or is called with False; while it is true, enqueues only append.
  ''' </summary>
  Private mbAsyncThread As Boolean

  '=======================================================
  Public Sub New(ByVal psName As String, ByVal poCallbacks As EventQueue.OnMessages)
    MyBase.New(psName, poCallbacks)
  End Sub

  '=======================================================
  Public Overrides Sub JoinAndDispose()
    MyBase.JoinAndDispose()

    'we want the events to be processed before we dispose
    'the speed of this is pretty critical, do not sleep for long
    While moList.Count > 0 AndAlso mbAsyncThread
      Threading.Thread.Sleep(5)
    End While
  End Sub

  '=======================================================
  Public Overrides Sub Dispose()
    MyBase.Dispose()

    ' Only the pending list is cleared; a batch already handed over stays with the callback.
    SyncCtl.EnterLock("EventQueueSelfThread::Dispose")
    Try
      moList.Clear()
    Finally
      SyncCtl.ExitLock("EventQueueSelfThread::Dispose")
    End Try
  End Sub

  '=======================================================
  Public Overrides Sub Enqueue(ByVal poMsg As Object)
    SyncCtl.EnterLock("EventQueueSelfThread::Enqueue")
    Try
      moList.Add(poMsg)

      ' Example: with the queue idle, Enqueue(a) delivers [a] at once and sets the flag;
      ' Enqueue(b) then just appends, and a later CallbackComplete(True) delivers [b].
      If Not mbAsyncThread Then mbAsyncThread = OnAsyncThread()
    Finally
      SyncCtl.ExitLock("EventQueueSelfThread::Enqueue")
    End Try
  End Sub

  '=======================================================
  Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection)
    SyncCtl.EnterLock("EventQueueSelfThread::EnqueueRange")
    Try
      moList.AddRange(poMsgs)

      If Not mbAsyncThread Then mbAsyncThread = OnAsyncThread()
    Finally
      SyncCtl.ExitLock("EventQueueSelfThread::EnqueueRange")
    End Try
  End Sub

  '=======================================================
  Public Overrides ReadOnly Property Count() As Integer
    Get
      Return moList.Count
    End Get
  End Property

  '=======================================================
  Private Function OnAsyncThread() As Boolean
    ' The list is swapped rather than copied, so the callback keeps its batch while new messages
    ' go into a fresh list; the return value becomes the outstanding-batch flag.
    If moList.Count > 0 Then
      'grab all messages up to now
      Dim loNewList As ArrayList = moList
      moList = New ArrayList
      moCallbacks.Invoke(loNewList)
      Return True
    Else
      Return False
    End If
  End Function

  '=======================================================
  Public Sub CallbackComplete(ByVal pbContinue As Boolean)
    'make sure only one OnEvents is triggered at a time
    SyncCtl.EnterLock("EventQueueSelfThread::CallbackComplete")
    Try
      ' False stops delivery even with messages pending; they stay queued until the next Enqueue
      ' restarts delivery.
      If pbContinue Then
        'will either restart the callback, or turn it off
        mbAsyncThread = OnAsyncThread()
      Else
        mbAsyncThread = False
      End If

    Finally
      SyncCtl.ExitLock("EventQueueSelfThread::CallbackComplete")
    End Try

  End Sub

End Class

''' <summary>
''' Typed twin of the class above, using List(Of T) storage and the same one-outstanding-batch
''' rules.
''' </summary>
Public Class EventQueueSelfThread(Of T)
  Inherits EventQueue(Of T)

  '=======================================================
  Private moList As New List(Of T)
  Private mbAsyncThread As Boolean

  '=======================================================
  Public Sub New(ByVal psName As String, ByVal poCallbacks As EventQueue(Of T).OnMessages)
    MyBase.New(psName, poCallbacks)
  End Sub

  '=======================================================
  Public Overrides Sub JoinAndDispose()
    MyBase.JoinAndDispose()

    'we want the events to be processed before we dispose
    'the speed of this is pretty critical, do not sleep for long
    While moList.Count > 0 AndAlso mbAsyncThread
      Threading.Thread.Sleep(5)
    End While
  End Sub

  '=======================================================
  Public Overrides Sub Dispose()
    MyBase.Dispose()

    SyncCtl.EnterLock("EventQueueSelfThread::Dispose")
    Try
      moList.Clear()
    Finally
      SyncCtl.ExitLock("EventQueueSelfThread::Dispose")
    End Try
  End Sub

  '=======================================================
  Public Overrides Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)
    ' piPriority is ignored, so messages are delivered in arrival order.
    SyncCtl.EnterLock("EventQueueSelfThread::Enqueue")
    Try
      moList.Add(poMsg)

      If Not mbAsyncThread Then mbAsyncThread = OnAsyncThread()
    Finally
      SyncCtl.ExitLock("EventQueueSelfThread::Enqueue")
    End Try
  End Sub

  '=======================================================
  Public Overrides Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T), ByVal piPriority As Integer)
    SyncCtl.EnterLock("EventQueueSelfThread::EnqueueRange")
    Try
      moList.AddRange(poMsgs)

      If Not mbAsyncThread Then mbAsyncThread = OnAsyncThread()
    Finally
      SyncCtl.ExitLock("EventQueueSelfThread::EnqueueRange")
    End Try
  End Sub

  '=======================================================
  Public Overrides ReadOnly Property Count() As Integer
    Get
      Return moList.Count
    End Get
  End Property

  '=======================================================
  Private Function OnAsyncThread() As Boolean
    If moList.Count > 0 Then
      'grab all messages up to now
      Dim loNewList As List(Of T) = moList
      moList = New List(Of T)
      moCallbacks.Invoke(loNewList)
      Return True
    Else
      Return False
    End If
  End Function

  '=======================================================
  Public Sub CallbackComplete(ByVal pbContinue As Boolean)
    'make sure only one OnEvents is triggered at a time
    SyncCtl.EnterLock("EventQueueSelfThread::CallbackComplete")
    Try
      If pbContinue Then
        'will either restart the callback, or turn it off
        mbAsyncThread = OnAsyncThread()
      Else
        mbAsyncThread = False
      End If

    Finally
      SyncCtl.ExitLock("EventQueueSelfThread::CallbackComplete")
    End Try

  End Sub

End Class
