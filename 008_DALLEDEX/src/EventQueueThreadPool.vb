''' <summary>
''' Delivers queued messages to the callback in batches on .NET thread-pool work items instead of a
''' dedicated thread; the generic class below repeats it for typed messages. An enqueue schedules
''' OnThreadPool only when mbThreadPool shows no work item queued or running, so at most one runs at
''' a time and batches stay in order. The work item swaps out the pending list under the lock and
''' invokes the callback outside it. It then relocks and either reschedules itself for messages that
''' arrived meanwhile or clears the flag. JoinAndDispose polls until both the list and the flag are
''' clear, while Dispose discards pending messages.
''' </summary>
Public Class EventQueueThreadPool
  Inherits EventQueue

  '=======================================================
  Private moList As New ArrayList
  ''' <summary>
  ''' True while a work item is queued or running; it is set from the QueueUserWorkItem result and
  ''' cleared only by the work item when it finds nothing new.
  ''' </summary>
  Private mbThreadPool As Boolean

  '=======================================================
  Public Sub New(ByVal psName As String, ByVal poCallbacks As EventQueue.OnMessages)
    MyBase.New(psName, poCallbacks)
  End Sub

  '=======================================================
  Public Overrides Sub JoinAndDispose()
    MyBase.JoinAndDispose()

    ' Polls every 5 ms until pending messages are delivered and no work item remains.
    While moList.Count > 0 OrElse mbThreadPool
      Threading.Thread.Sleep(5)
    End While
  End Sub

  '=======================================================
  Public Overrides Sub Dispose()
    MyBase.Dispose()

    SyncCtl.EnterLock("EventQueueThreadPool::Dispose")
    Try
      ' A work item already running finishes its current batch, then finds the list empty and
      ' clears the flag.
      moList.Clear()
    Finally
      SyncCtl.ExitLock("EventQueueThreadPool::Dispose")
    End Try
  End Sub

  '=======================================================
  Public Overrides Sub Enqueue(ByVal poMsg As Object)
    SyncCtl.EnterLock("EventQueueThreadPool::Enqueue")
    Try
      moList.Add(poMsg)

      ' QueueUserWorkItem returns True when the item is queued, and that result becomes the flag;
      ' later enqueues only append until the work item finishes.
      If Not mbThreadPool Then mbThreadPool = Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf OnThreadPool))
    Finally
      SyncCtl.ExitLock("EventQueueThreadPool::Enqueue")
    End Try
  End Sub

  '=======================================================
  Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection)
    SyncCtl.EnterLock("EventQueueThreadPool::EnqueueRange")
    Try
      moList.AddRange(poMsgs)

      If Not mbThreadPool Then mbThreadPool = Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf OnThreadPool))
    Finally
      SyncCtl.ExitLock("EventQueueThreadPool::EnqueueRange")
    End Try
  End Sub

  '=======================================================
  Public Overrides ReadOnly Property Count() As Integer
    Get
      Return moList.Count
    End Get
  End Property

  '=======================================================
  Private Sub OnThreadPool(ByVal state As Object)
    ' Swapping under the lock hands the whole pending list to this run while producers start a
    ' fresh one.
    SyncCtl.EnterLock("EventQueueThreadPool::OnThreadPool")
    Dim loList As ArrayList
    Try
      loList = moList
      moList = New ArrayList
    Finally
      SyncCtl.ExitLock("EventQueueThreadPool::OnThreadPool")
    End Try

    ' The callback runs without the lock, so producers are not blocked during delivery.
    If loList.Count > 0 Then moCallbacks.Invoke(loList)

    SyncCtl.EnterLock("EventQueueThreadPool::OnThreadPool2")
    Try
      ' Example: while [a, b] is being delivered, c arrives; the list now holds [c], so another
      ' work item is queued and delivers it.
      If moList.Count > 0 Then
        mbThreadPool = Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf OnThreadPool))
      Else
        mbThreadPool = False
      End If
    Finally
      SyncCtl.ExitLock("EventQueueThreadPool::OnThreadPool2")
    End Try
  End Sub

End Class

''' <summary>
''' Typed twin of the class above, using List(Of T) storage.
''' </summary>
Public Class EventQueueThreadPool(Of T)
  Inherits EventQueue(Of T)

  '=======================================================
  Private moList As New List(Of T)
  Private mbThreadPool As Boolean

  '=======================================================
  Public Sub New(ByVal psName As String, ByVal poCallbacks As EventQueue(Of T).OnMessages)
    MyBase.New(psName, poCallbacks)
  End Sub

  '=======================================================
  Public Overrides Sub JoinAndDispose()
    MyBase.JoinAndDispose()

    While moList.Count > 0 OrElse mbThreadPool
      Threading.Thread.Sleep(5)
    End While
  End Sub

  '=======================================================
  Public Overrides Sub Dispose()
    MyBase.Dispose()

    SyncCtl.EnterLock("EventQueueThreadPool::Dispose")
    Try
      moList.Clear()
    Finally
      SyncCtl.ExitLock("EventQueueThreadPool::Dispose")
    End Try
  End Sub

  '=======================================================
  Public Overrides Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)
    ' piPriority is ignored.
    SyncCtl.EnterLock("EventQueueThreadPool::Enqueue")
    Try
      moList.Add(poMsg)

      If Not mbThreadPool Then mbThreadPool = Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf OnThreadPool))
    Finally
      SyncCtl.ExitLock("EventQueueThreadPool::Enqueue")
    End Try
  End Sub

  '=======================================================
  Public Overrides Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T), ByVal piPriority As Integer)
    SyncCtl.EnterLock("EventQueueThreadPool::EnqueueRange")
    Try
      moList.AddRange(poMsgs)

      If Not mbThreadPool Then mbThreadPool = Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf OnThreadPool))
    Finally
      SyncCtl.ExitLock("EventQueueThreadPool::EnqueueRange")
    End Try
  End Sub

  '=======================================================
  Public Overrides ReadOnly Property Count() As Integer
    Get
      Return moList.Count
    End Get
  End Property

  '=======================================================
  Private Sub OnThreadPool(ByVal state As Object)
    SyncCtl.EnterLock("EventQueueThreadPool::OnThreadPool")
    Dim loList As List(Of T)
    Try
      loList = moList
      moList = New List(Of T)
    Finally
      SyncCtl.ExitLock("EventQueueThreadPool::OnThreadPool")
    End Try

    If loList.Count > 0 Then moCallbacks.Invoke(loList)

    SyncCtl.EnterLock("EventQueueThreadPool::OnThreadPool2")
    Try
      If moList.Count > 0 Then
        mbThreadPool = Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf OnThreadPool))
      Else
        mbThreadPool = False
      End If
    Finally
      SyncCtl.ExitLock("EventQueueThreadPool::OnThreadPool2")
    End Try
  End Sub

End Class
