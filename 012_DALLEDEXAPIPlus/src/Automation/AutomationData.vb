Imports DALLEDEX.Messages

Namespace Automation
    ''' <summary>
    ''' The user's server-side automation (alert) tasks. A task submitted from here arrives through
    ''' Host.AddNewAutomationTask with the task object in the "IAutomationTask" tag; later
    ''' MsgAutomationUpdate messages for the same AutomationID update it. FlashState toggles twice a second for the
    ''' views that flash active alerts.
    ''' </summary>
    Public Class AutomationData
        Implements IDisposable

        Public Event AlertTaskUpdate(ByVal poAlertTask As AlertTask)
        Public Event AlertTaskRemoved(ByVal poAlertTask As AlertTask)

        Private ReadOnly moHost As Host
        ''' <summary>
        ''' Holds every task of any kind, keyed by AutomationID. AlertTasks and the events deal only
        ''' with the AlertTask entries. The concurrent dictionary lets Message write while
        ''' AlertTasks enumerates on another thread.
        ''' </summary>
        Private ReadOnly moTasks As New System.Collections.Concurrent.ConcurrentDictionary(Of String, IAutomationTask)
        Private WithEvents moFlashTimer As System.Timers.Timer
        Private mbFlashState As Boolean

        Friend Sub New(ByVal poHost As Host)
            moHost = poHost
            ' A 500 ms auto-reset timer, started here, drives FlashState until Dispose.
            moFlashTimer = New System.Timers.Timer(500)
            moFlashTimer.AutoReset = True
            moFlashTimer.Start()
        End Sub

        Public ReadOnly Property Host() As Host
            Get
                Return moHost
            End Get
        End Property

        Public ReadOnly Property FlashState() As Boolean
            Get
                Return mbFlashState
            End Get
        End Property

        ''' <summary>
        ''' Builds a new list on each call, a snapshot that later updates do not change.
        ''' </summary>
        Public ReadOnly Property AlertTasks() As List(Of AlertTask)
            Get
                Return moTasks.Values.OfType(Of AlertTask)().ToList()
            End Get
        End Property

        Friend Sub Message(ByVal poMessage As Message)
            Dim loMsg As MsgAutomationUpdate = TryCast(poMessage, MsgAutomationUpdate)
            If loMsg Is Nothing OrElse String.IsNullOrEmpty(loMsg.AutomationID) Then Return

            ' A task object in the tag is a newly submitted one and replaces any entry under that
            ' ID. Without it, the stored task's Update gives the value to store.
            Dim loNew As IAutomationTask = TryCast(loMsg.TagData.Tag("IAutomationTask"), IAutomationTask)
            Dim loTask As IAutomationTask = Nothing
            If loNew IsNot Nothing Then
                loTask = loNew
            ElseIf moTasks.TryGetValue(loMsg.AutomationID, loTask) Then
                loTask = loTask.Update(loMsg)
            Else
                Tracing.WarnTrace("AutomationData.Message(), unknown task {0}", loMsg.AutomationID)
                Return
            End If
            ' An Update that returns Nothing leaves the stored task as it was and raises no event.
            If loTask Is Nothing Then Return

            moTasks(loMsg.AutomationID) = loTask
            If TypeOf loTask Is AlertTask Then
                RaiseEvent AlertTaskUpdate(DirectCast(loTask, AlertTask))
            End If
        End Sub

        ''' <summary>
        ''' System.Timers.Timer raises this on a thread-pool thread, since no SynchronizingObject is
        ''' set. Each tick flips the flag, giving one on/off cycle per second.
        ''' </summary>
        Private Sub moFlashTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles moFlashTimer.Elapsed
            mbFlashState = Not mbFlashState
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The Nothing check makes a second Dispose do nothing. After it, FlashState keeps its
            ' last value.
            If moFlashTimer IsNot Nothing Then
                moFlashTimer.Stop()
                moFlashTimer.Dispose()
                moFlashTimer = Nothing
            End If
        End Sub
    End Class
End Namespace
