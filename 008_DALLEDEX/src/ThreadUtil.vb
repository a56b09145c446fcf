Imports System.Threading

''' <summary>
''' Creates the program's named worker threads and stops them at shutdown.
''' </summary>
Public Module ThreadUtil

    Private ReadOnly moThreads As New List(Of Thread)
    Private Const StopTimeout As Integer = 5000

    ''' <summary>A named thread, not yet started. Background threads do not keep the process alive.</summary>
    Public Function CreateThread(poStart As ThreadStart, psName As String, Optional pbBackground As Boolean = True) As Thread
        Dim loThread As New Thread(poStart)
        loThread.Name = psName
        loThread.IsBackground = pbBackground
        SyncLock moThreads
            moThreads.RemoveAll(Function(t) t.ThreadState = ThreadState.Stopped)
            moThreads.Add(loThread)
        End SyncLock
        Return loThread
    End Function

    ''' <summary>Waits for the thread to end (StopTimeout unless given); one that does not end in time is aborted.</summary>
    Public Sub StopThread(poThread As Thread, Optional piTimeout As Integer = StopTimeout)
        If poThread Is Nothing Then Return
        Try
            If poThread IsNot Thread.CurrentThread AndAlso (poThread.ThreadState And ThreadState.Unstarted) = 0 Then
                If Not poThread.Join(piTimeout) Then
                    Trace.WriteLine(String.Format("ThreadUtil.StopThread: thread '{0}' did not stop, aborting", poThread.Name))
                    poThread.Abort()
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("ThreadUtil.StopThread: thread '{0}' {1}", poThread.Name, ex.Message))
        End Try
        SyncLock moThreads
            moThreads.Remove(poThread)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Waits for all the threads to end within one StopTimeout together (not one each: at exit most of them
    ''' never end on their own), aborting those still running.
    ''' </summary>
    Public Sub StopAllThreads()
        Dim loThreads As List(Of Thread)
        SyncLock moThreads
            loThreads = New List(Of Thread)(moThreads)
        End SyncLock
        Dim ldEnd As Date = Date.UtcNow.AddMilliseconds(StopTimeout)
        For Each loThread As Thread In loThreads
            If loThread.IsAlive Then StopThread(loThread, CInt(Math.Max(0, (ldEnd - Date.UtcNow).TotalMilliseconds)))
        Next
    End Sub

    ''' <summary>Flushes and closes the trace listeners at exit.</summary>
    Public Sub ShutdownTrace()
        Try
            Trace.Flush()
            Trace.Close()
        Catch ex As Exception
        End Try
    End Sub

End Module
