' Keeps the local automation tasks that are currently running, keyed by each task's UniqueID,
' behind one process-wide instance. RunOnceAsync asks the task to PreRun, then registers it under
' a lock with its start time. It then calls RunOnce with OnTaskUpdate as the callback the task
' uses to report back. Tasks are removed and disposed when they report completion or expiry, or
' when RunOnce fails. A one-second cleanup timer sweeps expired, complete or disposed entries and
' stops itself once the set is empty. Start times outlive the tasks, so callers can throttle
' repeat runs through GetLastRun.
Imports System.Threading
Imports DALLEDEX.APIPlus.Automation.Local
Imports DALLEDEX.APIPlus.Automation.Local.EventArgs
Imports System.Timers
Imports DALLEDEX.APIPlus.Automation.Local.Tasks
Imports DALLEDEX.T4Grid.Configuration

Namespace Automation.Local
    Public NotInheritable Class TaskManager
        Implements IDisposable, IEnumerable(Of TaskBase)

        ''' <summary>
        ''' Guards both dictionaries. Every method that changes them takes this lock, and
        ''' GetEnumerator, GetItems, ContainsKey and GetLastRun also read under it.
        ''' </summary>
        Private ReadOnly SyncRoot As New Object
        Private moTasks As New Dictionary(Of String, TaskBase)
        ''' <summary>
        ''' Time each UniqueID was last registered. Remove leaves entries here, so GetLastRun still
        ''' answers after the task is gone; only Clear empties it.
        ''' </summary>
        Private moTasksLastRun As New Dictionary(Of String, DateTime)
        Private mbIsDisposed As Boolean = False
        ''' <summary>
        ''' Fires every 1000 ms once started, and WithEvents wires its Elapsed event to the sweep
        ''' below. Elapsed is raised on a thread-pool thread, which is why the sweep takes SyncRoot.
        ''' </summary>
        Private WithEvents moCleanupTimer As System.Timers.Timer

        Public Event TaskUpdate(ByVal sender As Object, ByVal e As TaskEventArgs)

        Public Shared ReadOnly Instance As TaskManager = New TaskManager()

        Public Shared ReadOnly Property HasInstance As Boolean
            Get
                If (Instance IsNot Nothing) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Private moConfigContext As New ConfigContext

        ''' <summary>
        ''' Private, so the shared Instance is the only manager. The timer is created stopped and is
        ''' only started when a task is added.
        ''' </summary>
        Private Sub New()
            moCleanupTimer = New System.Timers.Timer(1000)
        End Sub

        Public ReadOnly Property ConfigContext As ConfigContext
            Get
                Return moConfigContext
            End Get
        End Property

        ''' <summary>
        ''' Swaps in fresh dictionaries under the lock, then disposes each task that was held and
        ''' empties the old collections, so no reader sees a half-cleared set. Errors are traced and
        ''' not rethrown.
        ''' </summary>
        Public Sub Clear()
            Try
                SyncLock SyncRoot
                    Dim oTasks As Dictionary(Of String, TaskBase) = moTasks
                    Dim oTasksLastRun As Dictionary(Of String, DateTime) = moTasksLastRun

                    moTasks = New Dictionary(Of String, TaskBase)
                    moTasksLastRun = New Dictionary(Of String, DateTime)

                    For Each oTask As TaskBase In oTasks.Values
                        oTask.Dispose()
                    Next

                    oTasks.Clear()
                    oTasksLastRun.Clear()
                End SyncLock
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Registers and starts a task. It returns True only when the task passed PreRun, no task
        ''' was already registered under its UniqueID, and RunOnce reported success. It returns
        ''' False after Dispose, for Nothing or disposed tasks, and on any exception.
        ''' </summary>
        Public Function RunOnceAsync(ByVal task As TaskBase, ByVal expires As DateTime) As Boolean
            Dim bln As Boolean = False

            If (Not mbIsDisposed) Then
                Try
                    If (task IsNot Nothing AndAlso Not task.IsDisposed) Then
                        Dim blnAdded As Boolean = False

                        ' PreRun runs before the lock is taken. If a task with the same UniqueID
                        ' is already registered, the new one is traced and ignored: it is neither
                        ' added nor disposed.
                        If (task.PreRun()) Then
                            SyncLock SyncRoot
                                If (Not moTasks.ContainsKey(task.UniqueID)) Then
                                    moTasks(task.UniqueID) = task
                                    ' Recorded at registration, so it marks the start of this run
                                    ' for GetLastRun.
                                    moTasksLastRun(task.UniqueID) = HighResolutionDateTime.Now
                                    blnAdded = True
                                Else
                                    Trace.WriteLine(String.Format("TaskManager::RunOnceAsync Task already exists.  UniqueID={0} Type={1}", task.UniqueID, task.GetType().ToString()), "T4APIPlus")
                                End If
                            End SyncLock
                        End If

                        If (blnAdded) Then
                            ' RunOnce runs on the caller's thread outside the lock. On failure the
                            ' task is removed and disposed here. The timer is started for every
                            ' added task, and the sweep stops it again when none remain.
                            If (task.RunOnce(expires, AddressOf OnTaskUpdate)) Then
                                bln = True
                            Else
                                bln = False
                                Remove(task)
                            End If
                            moCleanupTimer.Start()
                        End If
                    End If
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End If

            Return bln
        End Function

        ''' <summary>
        ''' Callback handed to each task's RunOnce. It removes the task once the task reports
        ''' Complete or its Expires time has passed; any other update leaves the task registered.
        ''' </summary>
        Private Sub OnTaskUpdate(ByVal task As TaskBase)
            If (task.Complete) Then
                Trace.WriteLine("TaskManager::OnTaskUpdate Removing Complete Task " & task.UniqueID, "T4APIPlus")
                Remove(task)
            ElseIf (task.Expires < HighResolutionDateTime.Now) Then
                Trace.WriteLine("TaskManager::OnTaskUpdate Removing Expired Task " & task.UniqueID, "T4APIPlus")
                Remove(task)
            End If
        End Sub

        ''' <summary>
        ''' Drops the task's entry and disposes it under the lock, keeping its last-run time. A
        ''' UniqueID that is not present leaves the dictionary unchanged.
        ''' </summary>
        Private Sub Remove(ByVal task As TaskBase)
            Try
                If (task IsNot Nothing) Then
                    SyncLock SyncRoot
                        moTasks.Remove(task.UniqueID)
                        task.Dispose()
                    End SyncLock
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Enumerates a copy taken under the lock, so callers can loop while tasks are added or
        ''' removed.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator(Of TaskBase) Implements IEnumerable(Of TaskBase).GetEnumerator
            SyncLock SyncRoot
                Return New List(Of TaskBase)(moTasks.Values).GetEnumerator()
            End SyncLock
        End Function

        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Default Public ReadOnly Property Item(ByVal key As String) As TaskBase
            Get
                Return moTasks(key)
            End Get
        End Property

        Public Function TryGetValue(ByVal key As String, ByRef value As TaskBase) As Boolean
            Return moTasks.TryGetValue(key, value)
        End Function

        Public Function ContainsKey(ByVal key As String) As Boolean
            SyncLock SyncRoot
                Return moTasks.ContainsKey(key)
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns an array snapshot. With no tasks, or on an error, it is an empty array rather
        ''' than Nothing.
        ''' </summary>
        Public Function GetItems() As TaskBase()
            Dim items As TaskBase() = New TaskBase() {}

            Try
                SyncLock SyncRoot
                    If (moTasks.Count > 0) Then
                        ReDim items(moTasks.Count - 1)
                        moTasks.Values.CopyTo(items, 0)
                    End If
                End SyncLock
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return items
        End Function

        ''' <summary>
        ''' Returns DateTime.MinValue for a key not registered since the last Clear, which puts any
        ''' throttle window far in the past.
        ''' </summary>
        Public Function GetLastRun(ByVal key As String) As DateTime
            Dim dtLastRun As DateTime = DateTime.MinValue
            Dim dt As DateTime = DateTime.MinValue

            SyncLock SyncRoot
                If (moTasksLastRun.TryGetValue(key, dt)) Then dtLastRun = dt
            End SyncLock

            Return dtLastRun
        End Function

        ''' <summary>
        ''' Marks the manager disposed first, so RunOnceAsync and the sweep stop acting. It then
        ''' stops the timer and disposes every task through Clear. Repeated calls do nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If (Not mbIsDisposed) Then
                    mbIsDisposed = True

                    If (moCleanupTimer IsNot Nothing) Then
                        moCleanupTimer.Stop()
                        moCleanupTimer.Dispose()
                        moCleanupTimer = Nothing
                    End If

                    Clear()
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Second path to removal besides OnTaskUpdate, covering tasks that never call back.
        ''' </summary>
        Private Sub moCleanupTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles moCleanupTimer.Elapsed
            If (Not mbIsDisposed) Then
                SyncLock SyncRoot
                    If (moTasks.Count > 0) Then
                        Dim lstRemove As New List(Of TaskBase)

                        For Each oTask As TaskBase In moTasks.Values
                            ' Drops tasks that are expired, complete or disposed. Removal happens
                            ' in a second loop because a Dictionary cannot change while it is
                            ' enumerated. Tasks removed here are disposed.
                            If (Not (oTask.Expires >= HighResolutionDateTime.Now AndAlso Not oTask.Complete) OrElse oTask.IsDisposed) Then
                                lstRemove.Add(oTask)
                            End If
                        Next

                        For Each oTask As TaskBase In lstRemove
                            moTasks.Remove(oTask.UniqueID)
                            oTask.Dispose()
                        Next
                    Else
                        ' Idles while there are no tasks; RunOnceAsync starts the timer again.
                        moCleanupTimer.Stop()
                    End If
                End SyncLock
            End If
        End Sub

    End Class
End Namespace
