''' <summary>
''' Delivers queued messages to the callback in batches on one dedicated thread per queue, which the
''' constructor starts; the generic class below repeats it for typed messages. Producers append
''' under the SyncController lock and pulse it. OnThread waits on that lock when nothing is pending,
''' swaps out the whole list and invokes the callback after releasing the lock, so slow callbacks do
''' not hold up producers. Shutdown sets mbQuit and pulses the worker before ThreadUtil.StopThread.
''' JoinAndDispose leaves pending messages to be delivered, whereas Dispose clears them first.
''' </summary>
Public Class EventQueueThread
  Inherits EventQueue

  '=======================================================
  Private moList As New ArrayList
  Private moThread As Threading.Thread
  ''' <summary>
  ''' Once set, the worker stops waiting and leaves its loop after the first pass that finds no
  ''' messages.
  ''' </summary>
  Private mbQuit As Boolean = False

  '=======================================================
  Public Sub New(ByVal psName As String, ByVal poCallbacks As EventQueue.OnMessages)
    MyBase.New(psName, poCallbacks)

    ' The thread name uses the same EventQueue-name format as the SyncController.
    moThread = ThreadUtil.CreateThread(New Threading.ThreadStart(AddressOf OnThread), String.Format("EventQueue-{0}", psName))
    moThread.Start()
  End Sub

  '=======================================================
  Public Overrides Sub JoinAndDispose()
    MyBase.JoinAndDispose()

    mbQuit = True
    If Not moThread Is Nothing Then
      SyncCtl.EnterLock("EventQueueThread::JoinAndDispose")
      Try
        ' The pulse wakes a worker blocked in Wait so it sees mbQuit; without it the worker could
        ' stay blocked with nothing arriving.
        SyncCtl.PulseAll()
      Finally
        SyncCtl.ExitLock("EventQueueThread::JoinAndDispose")
      End Try
      ThreadUtil.StopThread(moThread)
    End If
  End Sub

  '=======================================================
  Public Overrides Sub Dispose()
    MyBase.Dispose()

    mbQuit = True
    If Not moThread Is Nothing Then
      SyncCtl.EnterLock("EventQueueThread::Dispose")
      Try
        ' Clearing before the pulse means the worker's next pass finds nothing and exits instead
        ' of delivering leftovers.
        moList.Clear()
        SyncCtl.PulseAll()
      Finally
        SyncCtl.ExitLock("EventQueueThread::Dispose")
      End Try
      ThreadUtil.StopThread(moThread)
    End If
  End Sub

  '=======================================================
  Public Overrides Sub Enqueue(ByVal poMsg As Object)
    SyncCtl.EnterLock("EventQueueThread::Enqueue")
    Try
      moList.Add(poMsg)
      ' Pulsing while holding the lock wakes the worker if it is waiting for messages.
      SyncCtl.PulseAll()
    Finally
      SyncCtl.ExitLock("EventQueueThread::Enqueue")
    End Try
  End Sub

  '=======================================================
  Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection)
    SyncCtl.EnterLock("EventQueueThread::EnqueueRange")
    Try
      moList.AddRange(poMsgs)
      SyncCtl.PulseAll()
    Finally
      SyncCtl.ExitLock("EventQueueThread::EnqueueRange")
    End Try
  End Sub

  '=======================================================
  Public Overrides ReadOnly Property Count() As Integer
    Get
      Return moList.Count
    End Get
  End Property

  '=======================================================
  Private Sub OnThread()
    Dim liCount As Integer = 0

    ' The loop keeps running after mbQuit while the previous pass delivered something, draining
    ' late arrivals. Example: quitting with three messages pending delivers those three; the next
    ' pass finds none without waiting, and the loop ends.
    While Not mbQuit OrElse liCount > 0
      SyncCtl.EnterLock("EventQueueThread::OnThread")
      Dim loList As ArrayList
      Try
        If moList.Count > 0 Then
          loList = moList
          moList = New ArrayList
        Else
          ' Wait is skipped once quitting because no further pulse would come to end it; after a
          ' wake the list may still be empty, which the count check below handles.
          If Not mbQuit Then SyncCtl.Wait()
          loList = moList
          moList = New ArrayList
        End If
      Finally
        SyncCtl.ExitLock("EventQueueThread::OnThread")
      End Try

      liCount = loList.Count
      ' The callback runs outside the lock, so producers can keep enqueuing during delivery.
      If loList.Count > 0 Then moCallbacks.Invoke(loList)
    End While
  End Sub

End Class

''' <summary>
''' Typed twin of the class above; its thread is created with an extra True argument to
''' ThreadUtil.CreateThread.
''' </summary>
Public Class EventQueueThread(Of T)
  Inherits EventQueue(Of T)

  '=======================================================
  Private moList As New List(Of T)
  Private moThread As Threading.Thread
  Private mbQuit As Boolean = False

  '=======================================================
  Public Sub New(ByVal psName As String, ByVal poCallbacks As EventQueue(Of T).OnMessages)
    MyBase.New(psName, poCallbacks)

    moThread = ThreadUtil.CreateThread(New Threading.ThreadStart(AddressOf OnThread), String.Format("EventQueue-{0}", psName), True)
    moThread.Start()
  End Sub

  '=======================================================
  Public Overrides Sub JoinAndDispose()
    MyBase.JoinAndDispose()

    mbQuit = True
    If Not moThread Is Nothing Then
      SyncCtl.EnterLock("EventQueueThread::JoinAndDispose")
      Try
        SyncCtl.PulseAll()
      Finally
        SyncCtl.ExitLock("EventQueueThread::JoinAndDispose")
      End Try
      ThreadUtil.StopThread(moThread)
    End If
  End Sub

  '=======================================================
  Public Overrides Sub Dispose()
    MyBase.Dispose()

    mbQuit = True
    If Not moThread Is Nothing Then
      SyncCtl.EnterLock("EventQueueThread::Dispose")
      Try
        moList.Clear()
        SyncCtl.PulseAll()
      Finally
        SyncCtl.ExitLock("EventQueueThread::Dispose")
      End Try
      ThreadUtil.StopThread(moThread)
    End If
  End Sub

  '=======================================================
  Public Overrides Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)
    ' piPriority is ignored, so batches keep arrival order.
    SyncCtl.EnterLock("EventQueueThread::Enqueue")
    Try
      moList.Add(poMsg)
      SyncCtl.PulseAll()
    Finally
      SyncCtl.ExitLock("EventQueueThread::Enqueue")
    End Try
  End Sub

  '=======================================================
  Public Overrides Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T), ByVal piPriority As Integer)
    SyncCtl.EnterLock("EventQueueThread::EnqueueRange")
    Try
      moList.AddRange(poMsgs)
      SyncCtl.PulseAll()
    Finally
      SyncCtl.ExitLock("EventQueueThread::EnqueueRange")
    End Try
  End Sub

  '=======================================================
  Public Overrides ReadOnly Property Count() As Integer
    Get
      Return moList.Count
    End Get
  End Property

  '=======================================================
  Private Sub OnThread()
    Dim liCount As Integer = 0

    While Not mbQuit OrElse liCount > 0
      SyncCtl.EnterLock("EventQueueThread::OnThread")
      Dim loList As List(Of T)
      Try
        If moList.Count > 0 Then
          loList = moList
          moList = New List(Of T)
        Else
          If Not mbQuit Then SyncCtl.Wait()
          loList = moList
          moList = New List(Of T)
        End If
      Finally
        SyncCtl.ExitLock("EventQueueThread::OnThread")
      End Try

      liCount = loList.Count
      If loList.Count > 0 Then moCallbacks.Invoke(loList)
    End While
  End Sub

End Class
