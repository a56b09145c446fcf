Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Enqueuers add to a lock-free queue and signal; a dedicated thread takes everything queued so
''' far and delivers it as one batch, in order.
''' </summary>
Public Class EventQueueLockFreeThread
    Inherits EventQueue

    Private ReadOnly moQueue As New ConcurrentQueue(Of Object)
    ''' <summary>
    ''' An AutoResetEvent remembers one Set made while the thread is busy, so a signal that arrives
    ''' between draining the queue and WaitOne makes WaitOne return at once and no item is left
    ''' waiting.
    ''' </summary>
    Private ReadOnly moSignal As New AutoResetEvent(False)
    Private moThread As Thread
    ''' <summary>
    ''' This is set by JoinAndDispose or Dispose, and the thread reads it only when it finds the
    ''' queue empty.
    ''' </summary>
    Private mbQuit As Boolean = False

    Public Sub New(ByVal psName As String, ByVal poCallbacks As EventQueue.OnMessages)
        MyBase.New(psName, poCallbacks)
        moThread = ThreadUtil.CreateThread(New ThreadStart(AddressOf OnThread), String.Format("EventQueue-{0}", psName), True)
        moThread.Start()
    End Sub

    ''' <summary>Delivers what is queued, then ends the thread.</summary>
    Public Overrides Sub JoinAndDispose()
        MyBase.JoinAndDispose()
        ' The quit flag is set before the signal, so the woken thread sees it; it first delivers
        ' whatever is still queued and exits only when a drain comes back empty.
        mbQuit = True
        moSignal.Set()
        ThreadUtil.StopThread(moThread)
    End Sub

    ''' <summary>Drops what is queued and ends the thread.</summary>
    Public Overrides Sub Dispose()
        MyBase.Dispose()
        mbQuit = True
        Dim loItem As Object = Nothing
        ' The queue is emptied before the signal, so the thread finds nothing left and exits
        ' without calling the callback, unless another thread enqueues in the meantime.
        While moQueue.TryDequeue(loItem)
        End While
        moSignal.Set()
        ThreadUtil.StopThread(moThread)
    End Sub

    Public Overrides Sub Enqueue(ByVal poMsg As Object)
        moQueue.Enqueue(poMsg)
        moSignal.Set()
    End Sub

    Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection)
        ' Each item is added on its own, so items from a concurrent Enqueue can interleave with
        ' this range; a single Set wakes the thread for the whole range.
        For Each loMsg As Object In poMsgs
            moQueue.Enqueue(loMsg)
        Next
        moSignal.Set()
    End Sub

    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return moQueue.Count
        End Get
    End Property

    Private Sub OnThread()
        While True
            ' A new list is made on each pass because the callback receives the list itself and
            ' may keep it.
            Dim loList As New ArrayList
            Dim loItem As Object = Nothing
            While moQueue.TryDequeue(loItem)
                loList.Add(loItem)
            End While
            If loList.Count > 0 Then
                ' The callback runs on this thread. Items that arrive while it runs form the next
                ' batch: if A and B are delivered and C and D arrive during the callback, the next
                ' call gets [C, D].
                moCallbacks.Invoke(loList)
            ElseIf mbQuit Then
                Exit While
            Else
                ' The thread waits only when the queue is empty and no quit has been requested.
                moSignal.WaitOne()
            End If
        End While
    End Sub

End Class

''' <summary>
''' Generic form of EventQueueLockFreeThread; piPriority is ignored.
''' </summary>
Public Class EventQueueLockFreeThread(Of T)
    Inherits EventQueue(Of T)

    Private ReadOnly moQueue As New ConcurrentQueue(Of T)
    Private ReadOnly moSignal As New AutoResetEvent(False)
    Private moThread As Thread
    Private mbQuit As Boolean = False

    Public Sub New(ByVal psName As String, ByVal poCallbacks As EventQueue(Of T).OnMessages)
        MyBase.New(psName, poCallbacks)
        moThread = ThreadUtil.CreateThread(New ThreadStart(AddressOf OnThread), String.Format("EventQueue-{0}", psName), True)
        moThread.Start()
    End Sub

    Public Overrides Sub JoinAndDispose()
        MyBase.JoinAndDispose()
        ' Same order as the non-generic class: the quit flag first, then the signal, so what is
        ' still queued is delivered before the thread ends.
        mbQuit = True
        moSignal.Set()
        ThreadUtil.StopThread(moThread)
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        mbQuit = True
        Dim loItem As T = Nothing
        ' Emptying the queue before the signal makes the thread exit without delivering what was
        ' dropped.
        While moQueue.TryDequeue(loItem)
        End While
        moSignal.Set()
        ThreadUtil.StopThread(moThread)
    End Sub

    Public Overrides Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)
        ' The priority is not used; items are delivered strictly in the order they were enqueued.
        moQueue.Enqueue(poMsg)
        moSignal.Set()
    End Sub

    Public Overrides Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T), ByVal piPriority As Integer)
        For Each loMsg As T In poMsgs
            moQueue.Enqueue(loMsg)
        Next
        moSignal.Set()
    End Sub

    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return moQueue.Count
        End Get
    End Property

    Private Sub OnThread()
        While True
            ' The loop is the same as in the non-generic class, but it passes a typed List(Of T),
            ' again newly made for each batch.
            Dim loList As New List(Of T)
            Dim loItem As T = Nothing
            While moQueue.TryDequeue(loItem)
                loList.Add(loItem)
            End While
            If loList.Count > 0 Then
                moCallbacks.Invoke(loList)
            ElseIf mbQuit Then
                Exit While
            Else
                moSignal.WaitOne()
            End If
        End While
    End Sub

End Class
