' Shows the host's automation alert tasks in a grid, one row per AutomationID, and lets the user
' pause, resume, stop or dismiss a task with buttons drawn inside the Control column. Host updates
' arrive through the WithEvents moAlertData and are posted to the UI thread, where
' GetAlertGridData turns each task into a row array indexed by TaskGridData. When a task's Flash
' flag turns on, it joins moFlashingAlerts, which starts the looping alarm and a 50 ms timer whose
' repaints let CustomRowStyle blink the row in step with moAlertData.FlashState. Mouse handlers
' hit-test the button X ranges that the cell-drawing code computes in UpdateButtonLayout, and a
' press and release on the same button sends an MsgAutomationControl to the host on a pool thread.
' Tabs set a ViewType that CustomFilterRow uses to hide rows, and the first rows are loaded only
' by LoadSettings.
Imports System.Timers
Imports System.Media

Imports DALLEDEX.Messages
Imports DALLEDEX.APIPlus.Automation
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Grid
Imports Grid = DALLEDEX.T4Grid

Namespace Automation
Partial Public Class AlertManagerGrid
    Inherits ctlCoreBase
    Implements APIPlus.ISettings

#Region " Public Constants "

    ''' <summary>
    ''' Tab choices: each tab's Tag holds one of these values, and CustomFilterRow hides rows based
    ''' on it. All has no case in that filter, so it hides nothing.
    ''' </summary>
    Public Enum ViewType
        All = 1
        Active = 2
        ActiveRunning = 3
        ActivePaused = 4
        Finished = 5
    End Enum

    Public Enum Groupings
        None = 0
        Status = 1
        Target = 2
    End Enum

    ''' <summary>
    ''' Identifies the inline button under the mouse and is stored in miMouseControlButton as an
    ''' Integer. Cancel marks the single dismiss button on flashing rows. Play marks the third
    ''' button on other rows, which draws the stop image and sends AutomationControl.Stop. Edit is
    ''' 0, the same value GetMouseControl returns when nothing is hit, so only an empty task ID
    ''' tells "no button" apart from Edit.
    ''' </summary>
    Public Enum ControlButton
        Edit = 0
        Pause = 1
        Play = 2
        Cancel = 3
        Dismiss = 4
    End Enum

    ''' <summary>
    ''' Data indexes into each row's object array: GetAlertGridData fills them and CreateColumns
    ''' binds columns to them. The private constructor keeps the class from being instantiated.
    ''' </summary>
    Public Class TaskGridData
        Private Sub New()
            'Never call
        End Sub

        Public Const TaskID As Integer = 0
        Public Const SubmitTime As Integer = 1
        Public Const UpdateTime As Integer = 2
        ''' <summary>
        ''' This slot holds the AlertTask object itself, so the style, draw, filter and mouse
        ''' handlers can cast it back; the Control column is bound to this slot.
        ''' </summary>
        Public Const Task As Integer = 3
        Public Const TaskStatus As Integer = 4
        Public Const TaskDescription As Integer = 5
    End Class

#End Region

#Region " Private Members "

    ''' <summary>
    ''' Because this field is WithEvents, assigning it in the constructor is what connects the
    ''' AlertTaskUpdate and AlertTaskRemoved handlers.
    ''' </summary>
    Private WithEvents moAlertData As APIPlus.Automation.AutomationData
    ''' <summary>
    ''' The left and right edges of the Task cell that the button ranges were last computed for. It
    ''' starts Empty, so the first draw always computes the layout.
    ''' </summary>
    Private moControlsColumnsRange As Types.Range(Of Integer) = Types.Range(Of Integer).Empty
    ''' <summary>
    ''' Horizontal pixel spans of the inline buttons, shared by every row. Drawing places each image
    ''' at its range's Start, and GetMouseControl tests the mouse X against these spans, so hit
    ''' tests use whatever layout the last paint computed.
    ''' </summary>
    Private moEditButtonRange As Types.Range(Of Integer) = Types.Range(Of Integer).Empty
    Private moPausePlayButtonRange As Types.Range(Of Integer) = Types.Range(Of Integer).Empty
    Private moFinishButtonRange As Types.Range(Of Integer) = Types.Range(Of Integer).Empty
    Private moDismissButtonRange As Types.Range(Of Integer) = Types.Range(Of Integer).Empty
    ''' <summary>
    ''' AutomationID of the row whose enabled button is under the mouse, or empty or Nothing when
    ''' there is none; drawing highlights buttons only on this row.
    ''' </summary>
    Private msMouseHoverTaskID As String
    ''' <summary>
    ''' AutomationID recorded by a left press and reset to empty on release. While it is set,
    ''' MouseMove keeps the hover ID, and drawing uses the "down" colour.
    ''' </summary>
    Private msMouseDownTaskID As String
    ''' <summary>
    ''' Which button the press or hover refers to, as a ControlButton value; it is read only
    ''' together with one of the two IDs above.
    ''' </summary>
    Private miMouseControlButton As Integer
    ''' <summary>
    ''' Tasks that are flashing right now. UpdateFlash keeps the flash timer running only while this
    ''' list has entries.
    ''' </summary>
    Private moFlashingAlerts As New List(Of AlertTask)
    ''' <summary>
    ''' Fires every 50 ms on a pool thread, which gives about 20 repaints a second. Only UpdateFlash
    ''' starts or stops it.
    ''' </summary>
    Private WithEvents moFlashTimer As System.Timers.Timer
    Private mdtFlashTime As DateTime = DateTime.Now
    ''' <summary>
    ''' Plays the alarm file whose location InitAlarmSound sets.
    ''' </summary>
    Private mSoundPlayer As SoundPlayer

#End Region

#Region " Constructor "

    Public Sub New()
        MyBase.New
        Me.InitializeComponent()

        ' InitializeComponent must run first, because InitGrid and InitTools configure the
        ' designer-created controls.
        InitGrid()
        InitTools()

        'Sound:
        mSoundPlayer = New SoundPlayer()
        ' The player must exist before InitAlarmSound assigns its SoundLocation.
        InitAlarmSound()

        'Flash:
        moFlashTimer = New Timers.Timer(50)
        ' AutoReset keeps the timer ticking until UpdateFlash stops it. It is not started here.
        moFlashTimer.AutoReset = True

        ' Assigned last: once the events are connected, update handlers call UpdateFlash and
        ' StartAlarmSound, which need the timer and player created above.
        moAlertData = GlobalCore.Host.AlertData
    End Sub

#End Region

#Region " Private Methods "

#Region "  Flash "

    ''' <summary>
    ''' Raised on a pool thread, so the repaint is posted to the UI thread. Each repaint re-runs
    ''' CustomRowStyle, which reads moAlertData.FlashState, so flashing rows switch colour whenever
    ''' that state changes between ticks.
    ''' </summary>
    Private Sub moFlashTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles moFlashTimer.Elapsed
        Try
            Me.BeginInvoke(New Action(
           Sub()
               mdtFlashTime = HighResolutionDateTime.Now
               pgTasks.Refresh()
           End Sub))
        Catch ex As Exception
            Tracing.ErrorTrace("AlertManagerGrid.moFlashTimer_Elapsed(), Error: {0}", ex)
        End Try
    End Sub

#End Region

#Region " Updates "

    ''' <summary>
    ''' Merges one task update into the grid, then keeps the flashing list, alarm and timer in step
    ''' with the task's Flash flag.
    ''' </summary>
    Private Sub AlertData_AlertTaskUpdate(poAlertTask As AlertTask) Handles moAlertData.AlertTaskUpdate
        ' The host tells of task updates on its receive thread: the grid takes them on its own.
        If InvokeRequired Then
            BeginInvoke(New Action(Of AlertTask)(AddressOf AlertData_AlertTaskUpdate), poAlertTask)
            Exit Sub
        End If
        Try
            Dim laData() As Object = GetAlertGridData(poAlertTask)

            'Create or update row with the new data:
            pgTasks.AddRow(laData)

            ' The alarm and timer are started only when a task is not yet in the list, so repeated
            ' updates for a task that is already flashing do not restart the sound.
            If poAlertTask.Flash AndAlso
           Not moFlashingAlerts.Contains(poAlertTask) Then
                moFlashingAlerts.Add(poAlertTask)
                StartAlarmSound()
                UpdateFlash()
            ElseIf Not poAlertTask.Flash AndAlso
           moFlashingAlerts.RemoveAll(Function(t) t.AutomationID = poAlertTask.AutomationID) > 0 Then
                ' Reached when Flash is off and RemoveAll, matching by AutomationID, dropped at
                ' least one entry; the timer stops if the list is now empty.
                UpdateFlash()
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("AlertGridManager.AlertData_AlertTaskUpdate(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the row and any flashing entry with the same AutomationID, and re-checks the timer
    ''' only if an entry was dropped.
    ''' </summary>
    Private Sub AlertData_AlertTaskRemoved(poAlertTask As AlertTask) Handles moAlertData.AlertTaskRemoved
        pgTasks.RemoveRow(poAlertTask.AutomationID)
        If moFlashingAlerts.RemoveAll(Function(t) t.AutomationID = poAlertTask.AutomationID) > 0 Then
            UpdateFlash()
        End If
    End Sub

#End Region

#Region " Control Events "

    ''' <summary>
    ''' Stretches every tool strip item to the strip's full height whenever the strip resizes.
    ''' </summary>
    Private Sub tsTools_SizeChanged(sender As Object, e As EventArgs) Handles tsTools.SizeChanged
        For Each loItem As ToolStripItem In tsTools.Items
            If loItem.Height <> tsTools.Height Then
                loItem.Height = tsTools.Height
            End If
        Next loItem
    End Sub

    ''' <summary>
    ''' Chooses each row's background on every paint. A flashing task uses its own Color, or the
    ''' settings' default flash colour when Color is Empty, but only while FlashState is True.
    ''' Otherwise the row gets the grid's normal row colour. The timer's refreshes turn these
    ''' changes into blinking.
    ''' </summary>
    Private Sub pgTasks_CustomRowStyle(sender As Object, e As DALLEDEX.T4Grid.CustomRowStyleEventArgs) Handles pgTasks.CustomRowStyle
        Dim loTask As AlertTask = CType(e.Row.RowData(TaskGridData.Task), AlertTask)

        'Determine flash color:
        Dim loFlashColor As Color = loTask.Color
        If loTask.Color = Color.Empty Then
            loFlashColor = GlobalCore.Settings.AlertSettings.DefaultFlashColor
        End If

        'Set background color:
        If loTask.Flash AndAlso moAlertData.FlashState = True Then
            e.Style.BackColor = loFlashColor
        Else
            e.Style.BackColor = pgTasks.DefaultGridStyles.Row.BackColor
        End If
    End Sub

    ''' <summary>
    ''' Owner-draws only the Task column as inline buttons: a flashing row gets one centred dismiss
    ''' image, and other rows get edit, pause-or-play and stop images. Handled is set only when the
    ''' cell holds an AlertTask; otherwise the grid finishes the cell after the background drawn
    ''' here.
    ''' </summary>
    Private Sub pgTasks_CustomDrawGridCell(sender As Object, e As DALLEDEX.T4Grid.CustomDrawGridCellEventArgs) Handles pgTasks.CustomDrawGridCell

        If e.Column.DataIndex = TaskGridData.Task Then
            e.DrawCellBackground()

            If e.Row.RowData(TaskGridData.Task) IsNot Nothing AndAlso TypeOf e.Row.RowData(TaskGridData.Task) Is AlertTask Then
                Dim loTask As AlertTask = CType(e.Row.RowData(TaskGridData.Task), AlertTask)

                If loTask.Flash Then
                    Dim loCancelColor As Color = SharedSettingsHost.Instance.DisplaySettings.Styles.GridInlineButtonFace.FontColor
                    ' The hover colour applies only to the row under the mouse, and the pressed
                    ' colour replaces it while a press is pending. On flashing rows, only the
                    ' Cancel (dismiss) button takes it.
                    If loTask.AutomationID.Equals(msMouseHoverTaskID) Then
                        Dim loNewColor As Color = SharedSettingsHost.Instance.DisplaySettings.Styles.GridInlineButtonFaceOver.FontColor
                        If Not String.IsNullOrEmpty(msMouseDownTaskID) Then
                            loNewColor = SharedSettingsHost.Instance.DisplaySettings.Styles.GridInlineButtonFaceDown.FontColor
                        End If

                        Select Case miMouseControlButton
                            Case ControlButton.Cancel
                                loCancelColor = loNewColor
                        End Select

                    End If
                    Dim loCancelImage As Image = APIPlus.Resources.GetMonocromeImage(PngResource.Error16x16_Red, loCancelColor, False)

                    ' Brings the shared button ranges up to date for this cell's edges before the
                    ' dismiss image is placed at moDismissButtonRange.Start.
                    UpdateButtonLayout(e.BoundingRect)

                    'Calculate the top/bottom:
                    Dim liTop As Integer = e.BoundingRect.Top + (e.Row.Height - loCancelImage.Height) / 2

                    'Draw dismiss button:
                    e.Graphics.DrawImageUnscaled(loCancelImage, moDismissButtonRange.Start, liTop)

                Else

                    Dim loEditColor As Color = SharedSettingsHost.Instance.DisplaySettings.Styles.GridInlineButtonFace.FontColor
                    Dim loPauseColor As Color = SharedSettingsHost.Instance.DisplaySettings.Styles.GridInlineButtonFace.FontColor
                    Dim loCancelColor As Color = SharedSettingsHost.Instance.DisplaySettings.Styles.GridInlineButtonFace.FontColor
                    If loTask.AutomationID.Equals(msMouseHoverTaskID) Then
                        Dim loNewColor As Color = SharedSettingsHost.Instance.DisplaySettings.Styles.GridInlineButtonFaceOver.FontColor
                        If Not String.IsNullOrEmpty(msMouseDownTaskID) Then
                            loNewColor = SharedSettingsHost.Instance.DisplaySettings.Styles.GridInlineButtonFaceDown.FontColor
                        End If

                        ' GetMouseControl reports the third slot as Play, so Play recolours the
                        ' stop image here.
                        Select Case miMouseControlButton
                            Case ControlButton.Edit
                                loEditColor = loNewColor
                            Case ControlButton.Pause
                                loPauseColor = loNewColor
                            Case ControlButton.Play
                                loCancelColor = loNewColor
                        End Select

                    End If

                    ' Finished tasks show edit and stop in the disabled colour.
                    If loTask.UpdateMessage.State = DALLEDEX.Automation.TaskDef.AutomationTaskState.Finished Then
                        loEditColor = SharedSettingsHost.Instance.DisplaySettings.Styles.GridInlineButtonFaceDisabled.FontColor
                        loCancelColor = SharedSettingsHost.Instance.DisplaySettings.Styles.GridInlineButtonFaceDisabled.FontColor
                    End If
                    ' Pause/play is enabled only while the task is Running or Paused. The pause
                    ' and play images share this colour.
                    If loTask.UpdateMessage.State <> DALLEDEX.Automation.TaskDef.AutomationTaskState.Running AndAlso
                       loTask.UpdateMessage.State <> DALLEDEX.Automation.TaskDef.AutomationTaskState.Paused Then
                        loPauseColor = SharedSettingsHost.Instance.DisplaySettings.Styles.GridInlineButtonFaceDisabled.FontColor
                    End If

                    'Images:
                    Dim loEditImage As Image = APIPlus.Resources.GetMonocromeImage(PngResource.cmdEdit16x20, loEditColor, False)
                    Dim loPauseImage As Image = APIPlus.Resources.GetMonocromeImage(PngResource.cmdPause16x16, loPauseColor, False)
                    Dim loPlayImage As Image = APIPlus.Resources.GetMonocromeImage(PngResource.cmdPlay16x16, loPauseColor, False)
                    Dim loCancelImage As Image = APIPlus.Resources.GetMonocromeImage(PngResource.cmdStop16x16, loCancelColor, False)

                    ' UpdateButtonLayout sets the X positions. The Y below centres the image in
                    ' the row using '/', a Double division that is rounded when assigned to
                    ' Integer: Top 100, row height 27 and image height 16 give 105.5, which rounds
                    ' to the even value 106.
                    UpdateButtonLayout(e.BoundingRect)

                    'Calculate the top/bottom:
                    Dim liTop As Integer = e.BoundingRect.Top + (e.Row.Height - loEditImage.Height) / 2

                    'Draw buttons:
                    e.Graphics.DrawImageUnscaled(loEditImage, moEditButtonRange.Start, liTop)
                    ' The middle slot shows play when the task is Paused and pause otherwise.
                    ' GetMouseControl reports both as Pause, and MouseUp picks the command from
                    ' the task's state.
                    If loTask.UpdateMessage.State = DALLEDEX.Automation.TaskDef.AutomationTaskState.Paused Then
                        e.Graphics.DrawImageUnscaled(loPlayImage, moPausePlayButtonRange.Start, liTop)
                    Else
                        e.Graphics.DrawImageUnscaled(loPauseImage, moPausePlayButtonRange.Start, liTop)
                    End If
                    e.Graphics.DrawImageUnscaled(loCancelImage, moFinishButtonRange.Start, liTop)
                End If

                ' The border is drawn last so the images do not cover it.
                e.DrawCellBorder()
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tracks the row and button under the mouse for hover drawing, and repaints only when either
    ''' one changes, not on every move.
    ''' </summary>
    Private Sub pgTasks_MouseMove(sender As Object, e As MouseEventArgs) Handles pgTasks.MouseMove
        Dim lsPreviousHovetAT As String = msMouseHoverTaskID
        Dim liPreviousMouseControl As Integer = miMouseControlButton

        'Clear up if no longer needed:
        If String.IsNullOrEmpty(msMouseDownTaskID) Then
            ' With no press recorded, the hover is cleared before the new hit test, so moving off
            ' every button removes the highlight.
            msMouseHoverTaskID = Nothing
        End If

        'Get current mouse position:
        If e.Button = Windows.Forms.MouseButtons.None Then
            ' The hit test runs only when no mouse button is held. While dragging, the stored
            ' hover and button stay as they were.
            Dim laInfo As Tuple(Of String, Integer) = GetMouseControl(e.Location)
            msMouseHoverTaskID = laInfo.Item1
            miMouseControlButton = laInfo.Item2
        End If

        'Refresh if necessary:
        If Not String.Equals(lsPreviousHovetAT, msMouseHoverTaskID) OrElse
           liPreviousMouseControl <> miMouseControlButton Then
            pgTasks.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Records the task and button under a left press. An empty ID means the press missed every
    ''' enabled button, and MouseUp then sends nothing.
    ''' </summary>
    Private Sub pgTasks_MouseDown(sender As Object, e As MouseEventArgs) Handles pgTasks.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim laInfo As Tuple(Of String, Integer) = GetMouseControl(e.Location)
            msMouseDownTaskID = laInfo.Item1
            miMouseControlButton = laInfo.Item2

            'Refresh:
            pgTasks.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' A command is sent only when the release lands on the same task and button as the press.
    ''' Messages go out through Task.Run so the UI does not wait on SendMessage. Afterwards the
    ''' press state is cleared and the grid is repainted.
    ''' </summary>
    Private Sub pgTasks_MouseUp(sender As Object, e As MouseEventArgs) Handles pgTasks.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Left Then
            'Get the alert/button:
            Dim laInfo As Tuple(Of String, Integer) = GetMouseControl(e.Location)

            'Process control:
            If Not String.IsNullOrEmpty(laInfo.Item1) AndAlso
               laInfo.Item1.Equals(msMouseDownTaskID) AndAlso
               laInfo.Item2 = miMouseControlButton Then

                Select Case laInfo.Item2
                    Case ControlButton.Edit
                        Dim loHitInfo As DALLEDEX.T4Grid.HitInfo = pgTasks.ComputeHitInfo(e.Location)

                        If loHitInfo.Row IsNot Nothing AndAlso loHitInfo.Column.DataIndex = TaskGridData.Task Then
                        End If

                    ' Dismiss on a flashing row sends Dismiss stamped with the host's remote time
                    ' and stops the looping alarm. The task leaves moFlashingAlerts only through a
                    ' later host update with Flash off, or through its removal.
                    Case ControlButton.Cancel
                        Dim loHitInfo As DALLEDEX.T4Grid.HitInfo = pgTasks.ComputeHitInfo(e.Location)

                        If loHitInfo.Row IsNot Nothing AndAlso loHitInfo.Column.DataIndex = TaskGridData.Task Then
                            Dim loTask As AlertTask = CType(loHitInfo.Row.RowData(TaskGridData.Task), AlertTask)

                            'Send control:
                            Dim loControl As MsgAutomationControl = New MsgAutomationControl()
                            loControl.AutomationID = loTask.AutomationID
                            loControl.UserID = loTask.UserID
                            loControl.Time = GlobalCore.Host.RemoteTime()
                            loControl.Control = AutomationControl.Dismiss
                            Task.Run(New Action(
                            Sub()
                                GlobalCore.Host.SendMessage(loControl, False)
                            End Sub))

                            'Stop alarm:
                            StopAlarmSound()

                        End If

                    Case Else   'Running/Paused/Finished/Close
                        Dim loHitInfo As DALLEDEX.T4Grid.HitInfo = pgTasks.ComputeHitInfo(e.Location)

                        If loHitInfo.Row IsNot Nothing AndAlso loHitInfo.Column.DataIndex = TaskGridData.Task Then
                            Dim loTask As AlertTask = CType(loHitInfo.Row.RowData(TaskGridData.Task), AlertTask)

                            'Send control:
                            Dim loControl As MsgAutomationControl = New MsgAutomationControl()
                            loControl.AutomationID = loTask.AutomationID
                            loControl.UserID = loTask.UserID
                            loControl.Time = GlobalCore.Host.RemoteTime()
                            ' Pause toggles on the current state: Running sends Pause and Paused
                            ' sends Run. Any other state returns at once without sending. The
                            ' third button (Play) sends Stop.
                            Select Case laInfo.Item2
                                Case ControlButton.Pause
                                    If loTask.UpdateMessage.State = DALLEDEX.Automation.TaskDef.AutomationTaskState.Running Then
                                        loControl.Control = AutomationControl.Pause
                                    ElseIf loTask.UpdateMessage.State = DALLEDEX.Automation.TaskDef.AutomationTaskState.Paused Then
                                        loControl.Control = AutomationControl.Run
                                    Else
                                        Exit Sub
                                    End If
                                Case ControlButton.Play
                                    loControl.Control = AutomationControl.Stop
                            End Select
                            Task.Run(New Action(
                            Sub()
                                GlobalCore.Host.SendMessage(loControl, False)
                            End Sub))
                            ' msMouseDownTaskID equals the task's ID here, because the condition
                            ' above required the release target to match it.
                            Tracing.InfoTrace("AlertManagerGrid.pgTasks_MouseUp(), TaskID: {0}, Sent control message to {1} the task.", msMouseDownTaskID, loControl.Control)
                        End If
                End Select
            End If

            'Clear up:
            msMouseDownTaskID = String.Empty
            ' This repaint drops the pressed colour, since msMouseDownTaskID is now empty.
            pgTasks.Refresh()
        End If
    End Sub

#End Region

#End Region

#Region " Grid "

    ''' <summary>
    ''' Hides rows that do not fit menViewType by setting Filtered; rows under All are never hidden.
    ''' </summary>
    Private Sub pgTasks_CustomFilterRow(sender As Object, e As DALLEDEX.T4Grid.CustomFilterEventArgs) Handles pgTasks.CustomFilterRow
        Dim loTask As AlertTask = CType(e.Row.RowData(TaskGridData.Task), AlertTask)

        Select Case menViewType
            ' Active keeps Finished rows that are still flashing, so alerts waiting to be
            ' dismissed stay visible.
            Case ViewType.Active
                'Hide any Finished script runs that are not flashing:
                If loTask.UpdateMessage.State = DALLEDEX.Automation.TaskDef.AutomationTaskState.Finished AndAlso Not loTask.Flash Then
                    e.Filtered = True
                End If

            Case ViewType.ActiveRunning
                'Show all active, running scripts:
                If loTask.UpdateMessage.State <> DALLEDEX.Automation.TaskDef.AutomationTaskState.Running Then
                    e.Filtered = True
                End If

            Case ViewType.ActivePaused
                'Show all active, paused scripts:
                If loTask.UpdateMessage.State <> DALLEDEX.Automation.TaskDef.AutomationTaskState.Paused Then
                    e.Filtered = True
                End If

            Case ViewType.Finished
                'Show all finished scripts:
                If loTask.UpdateMessage.State <> DALLEDEX.Automation.TaskDef.AutomationTaskState.Finished Then
                    e.Filtered = True
                End If

        End Select
    End Sub

#End Region

#Region " Tabs "

    ''' <summary>
    ''' Raised by UpdateView with the tab text and the "Alert Manager" resource string, for example
    ''' "Active - Alert Manager".
    ''' </summary>
    Public Event ViewDescriptionChanged(ByVal psDescription As String)

    ''' <summary>
    ''' Switching tabs changes menViewType and the view description through TabChanged.
    ''' </summary>
    Private Sub ddTabs_CheckedChanged(sender As Object, poDropDownItem As DropDownItem) Handles ddTabs.CheckedChanged
        TabChanged(poDropDownItem)
    End Sub

    ''' <summary>
    ''' Keeps the header panel exactly as tall as the tab strip.
    ''' </summary>
    Private Sub ddTabs_SizeChanged(sender As Object, e As EventArgs) Handles ddTabs.SizeChanged
        If Not pnlHeader.Height = ddTabs.Height Then
            pnlHeader.Height = ddTabs.Height
        End If
    End Sub

#End Region

#Region " Grid Setup "

    ''' <summary>
    ''' Configures pgTasks once, during construction. Columns must exist before SetGridLayout and
    ''' the width and stretch settings, which look columns up by the names CreateColumns gives them.
    ''' </summary>
    Private Sub InitGrid()
        Try
            With pgTasks
                .AsyncMode = Grid.AsyncMode.Sync
                .SelectionMode = Grid.SelectionMode.One
                ' Data index 0 is TaskID, the AutomationID, which is the same value RemoveRow
                ' receives.
                .SetFindDataIndex(0)
                ' Xor flips the CurrentCell bit of the selected-row flags, which turns it off when
                ' the defaults have it set.
                .DefaultGridStyles.SelectedRow.StyleFlags = pgTasks.DefaultGridStyles.SelectedRow.StyleFlags Xor Grid.StyleFlags.CurrentCell
                .DefaultGridStyles.SelectedRow.BackColor = Color.LightGray
                .AutoSizeOnFontChange = Grid.BestFitType.All
                .DefaultGridStyles.Grid.AllMargins = 2
                .BestFitMaxRows = 10
                .GroupMode = Grid.GroupMode.None
                .Dock = DockStyle.Fill
                .EditMode = Grid.EditMode.Advanced
                .FocusMode = Grid.FocusMode.RowAndColumns
                .WrapRowFocus = True
                .ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Grids

                'Styles:
                .DefaultGridStyles.ColumnHeader.AllMargins = 3
                ' Overrides the margin of 2 set above, so the grid margin ends up as 3.
                .DefaultGridStyles.Grid.AllMargins = 3
                .DefaultGridStyles.Row.MarginTop = 5
                .DefaultGridStyles.Row.MarginBottom = 5
                .UpdateStyle()
            End With

            'Init columns and layout:
            CreateColumns()
            pgTasks.SetGridLayout("Default")
            pgTasks.Columns("Status").Stretch = 1
            pgTasks.Columns("Description").Stretch = 2
            pgTasks.Columns("SubmitTime").Width = 60
            pgTasks.Columns("Control").Width = 120
            ' Sorts submission time descending, so the newest tasks come first.
            pgTasks.Columns("SubmitTime").SortDirection = Grid.SortDirection.Descending

            'Context menu:
            moBestFitController = New MenuControllerBestFitColumns(pgTasks, mnuContext)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region " Tools "

    ''' <summary>
    ''' Runs from the constructor. InitTabs builds the tab items here, before LoadSettings tries to
    ''' select one.
    ''' </summary>
    Public Sub InitTools()
        Try

            tsbProperties.AutoToolTip = True
            tsbProperties.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Properties")
            tsbProperties.ImageResource = PngResource.cmdProperties20x20

            InitTabs()

            'Init renderer:
            tsTools.Renderer = APIPlus.StandardRenderer.DefaultRenderer
            mnuContext.Renderer = APIPlus.StandardRenderer.DefaultRenderer

            'Setup context menu:
            mnuContext.ShowImageMargin = False
            mnuContext.ShowCheckMargin = False

            'Setup tool list:
            tsTools.ShowItemToolTips = False
            ' Keeps the tool strip above the other controls in z-order.
            tsTools.BringToFront()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub CreateToolList()
        Try

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>The alert settings the manager flashes and sounds with; a new alarm file is taken at once.</summary>
    Private Sub tsbProperties_Click(sender As Object, e As EventArgs) Handles tsbProperties.Click
        ' Properties can be shown only when the parent form is a frmCore; otherwise the click does
        ' nothing. The callback passes InitAlarmSound, so a changed alarm file takes effect.
        Dim loForm As frmCore = TryCast(ParentForm, frmCore)
        If loForm IsNot Nothing Then loForm.DisplayProperties(Sub(a) InitAlarmSound(), tsTools.PointToScreen(tsbProperties.Bounds.Location), tsbProperties.Bounds.Size, pgTasks, GlobalCore.Settings.AlertSettings)
    End Sub

#End Region

#Region " Views "

    ''' <summary>
    ''' Starts as Active. LoadSettings selects the tab with this name, and TabChanged overwrites it
    ''' from the chosen tab's Tag.
    ''' </summary>
    Private menViewType As ViewType = ViewType.Active
    Private moBestFitController As MenuControllerBestFitColumns

    ''' <summary>
    ''' Called after menViewType changes: it clears the grid's row filter and announces the new
    ''' description.
    ''' </summary>
    Private Sub UpdateView()
        pgTasks.SetRowFilter(Nothing)
        RaiseEvent ViewDescriptionChanged(GetViewDescription())
    End Sub

#End Region

#Region " Settings "

    ''' <summary>
    ''' Sets only the player's location and does not load the file. If the file is missing from both
    ''' places, the error appears when StartAlarmSound loads it.
    ''' </summary>
    Private Sub InitAlarmSound()
        'Get the alarm sound file path:
        Dim lsAlarmPath As String = GlobalCore.Settings.AlertSettings.AlarmSoundFile.FullName

        'If the specified file is not found, use the one supplied in the installation:
        If Not System.IO.File.Exists(lsAlarmPath) Then
            ' Falls back to the same file name under Alarm_Audio_Path(); for example, a configured
            ' path whose file no longer exists becomes that folder plus its file name.
            Dim lsFilename As String = System.IO.Path.GetFileName(lsAlarmPath)
            lsAlarmPath = System.IO.Path.Combine(Alarm_Audio_Path(), lsFilename)
        End If

        mSoundPlayer.SoundLocation = lsAlarmPath
    End Sub

    ''' <summary>
    ''' Order matters: grid layout first, then display fonts, then the tab matching menViewType,
    ''' then the description, and finally rows from the host. Layout is suspended throughout. Rows
    ''' loaded here do not start flashing or the alarm, because only AlertTaskUpdate adds tasks to
    ''' moFlashingAlerts.
    ''' </summary>
    Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
        Me.SuspendLayout()

        pgTasks.LoadSettings(poNode)

        'Setup tabs:
        OnCoreSettingsChanged(DefaultSettings.SettingType.All)
        If ddTabs IsNot Nothing Then
            If ddTabs.Count <> 0 Then
                ' Tabs are matched by name, which InitTabs sets to the ViewType's enum name.
                ddTabs.SelectItem(menViewType.ToString, True)
            End If
        End If

        UpdateView()

        'Load data:
        LoadAlertTasks()

        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Writes only the grid's own settings; the selected view is not among them.
    ''' </summary>
    Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
        'Save grid layout:
        pgTasks.SaveSettings(poNode, False)
    End Sub

    ''' <summary>
    ''' Acts only when the Display bit is set: it rebuilds the tab and tool strip font from the tab
    ''' display style and repaints the grid, so the inline button colours follow the new styles.
    ''' </summary>
    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As DefaultSettings.SettingType)
        Try
            If (SettingType And DefaultSettings.SettingType.Display) = DefaultSettings.SettingType.Display Then
                Dim loFont As System.Drawing.Font = New Font(ddTabs.Font.FontFamily, CSng(SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize), SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)
                ddTabs.Font = loFont
                tsTools.Font = loFont

                'Refresh:
                pgTasks.Refresh()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Joins the tab text and the resource string, giving "Finished - Alert Manager" for the
    ''' Finished tab. On an error it traces and returns an empty string.
    ''' </summary>
    Private Function GetViewDescription() As String
        Try
            Dim lsTab As String = GetTabDisplay()
            Dim lsViews As String = ResourceManager.GetResourceString(Me.GetType(), "Alert Manager")
            Return String.Format("{0} - {1}", lsTab, lsViews)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Returns the selected tab's unchecked text, or an empty string when no tab is selected or an
    ''' error occurs.
    ''' </summary>
    Public Function GetTabDisplay() As String
        Try
            Dim lsTabText As String = ""
            If ddTabs.DropDownItem IsNot Nothing Then
                lsTabText = ddTabs.DropDownItem.TextUnChecked
            End If
            Return lsTabText
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return ""
    End Function

#Region " Load Data "

    ''' <summary>
    ''' Rebuilds every row from the host's current task list. Clearing first means tasks that are
    ''' gone do not linger.
    ''' </summary>
    Private Sub LoadAlertTasks()
        pgTasks.ClearRows()

        For Each loTask As AlertTask In GlobalCore.Host.AlertData.AlertTasks
            Dim laData() As Object = GetAlertGridData(loTask)

            'Add/Update row:
            pgTasks.AddRow(laData)
        Next loTask
    End Sub

    ''' <summary>
    ''' Maps one task to a six-slot row array (indexes 0–5, one for each TaskGridData constant), so
    ''' adding a constant also means enlarging the array. UpdateTime fills slot 2, but no column in
    ''' CreateColumns binds it.
    ''' </summary>
    Private Function GetAlertGridData(ByVal poAlertTask As AlertTask) As Object()
        'Populate:
        Dim laData(5) As Object
        laData(TaskGridData.TaskID) = poAlertTask.AutomationID
        laData(TaskGridData.SubmitTime) = poAlertTask.SubmitTime
        laData(TaskGridData.UpdateTime) = poAlertTask.UpdateMessage.Time
        laData(TaskGridData.Task) = poAlertTask
        laData(TaskGridData.TaskStatus) = poAlertTask.UpdateMessage.StatusDetail
        laData(TaskGridData.TaskDescription) = poAlertTask.Description

        Return laData
    End Function

#End Region

#Region " Columns "

    ''' <summary>
    ''' The third argument is the data index: SubmitTime and SubmitTimeFull both show slot 1 in
    ''' different formats, and Control shows slot 3, the AlertTask drawn as buttons. InitGrid looks
    ''' these columns up by the names given here.
    ''' </summary>
    Private Sub CreateColumns()
        pgTasks.AddColumn("Default", "UniqueID", 0, ResourceManager.GetResourceString(Me.GetType(), "Unique ID"), False, Grid.TextAlignment.CenterLeft, Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
        pgTasks.AddColumn("Default", "SubmitTime", 1, ResourceManager.GetResourceString(Me.GetType(), "Submit Time"), True, Grid.TextAlignment.CenterLeft, Grid.FormatType.Time, "{0:h:mm:ss.fff tt}", 72, False, False, "", Nothing, "")
        pgTasks.AddColumn("Default", "SubmitTimeFull", 1, ResourceManager.GetResourceString(Me.GetType(), "Submit Time Full"), False, Grid.TextAlignment.CenterLeft, Grid.FormatType.Time, "{0:h:mm:ss.fff tt dd MMM yyyy}", 100, False, False, "", Nothing, "")
        pgTasks.AddColumn("Default", "Status", 4, ResourceManager.GetResourceString(Me.GetType(), "Status"), True, Grid.TextAlignment.CenterLeft, Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
        pgTasks.AddColumn("Default", "Description", 5, ResourceManager.GetResourceString(Me.GetType(), "Description"), True, Grid.TextAlignment.CenterLeft, Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
        pgTasks.AddColumn("Default", "Control", 3, ResourceManager.GetResourceString(Me.GetType(), "Control"), True, Grid.TextAlignment.CenterLeft, Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
    End Sub

#End Region

#Region " Sound "

    ''' <summary>
    ''' Loops the configured alarm until StopAlarmSound is called. A failure is traced and does not
    ''' affect the flashing.
    ''' </summary>
    Private Sub StartAlarmSound()
        If mSoundPlayer IsNot Nothing Then
            Try
                ' Loaded here: a missing file throws in this call (PlayLooping would load it on another thread).
                mSoundPlayer.Load()
                mSoundPlayer.PlayLooping()
            Catch ex As Exception
                Tracing.ErrorTrace("AlertManagerGrid.StartAlarmSound(), Error: {0}", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stops the looping alarm even if other tasks are still flashing; errors are traced.
    ''' </summary>
    Private Sub StopAlarmSound()
        If mSoundPlayer IsNot Nothing Then
            Try
                mSoundPlayer.Stop()
            Catch ex As Exception
                Tracing.ErrorTrace("AlertManagerGrid.StopAlarmSound(), Error: {0}", ex)
            End Try
        End If
    End Sub

#End Region

#Region " Flash "

    ''' <summary>
    ''' Called each time moFlashingAlerts may have changed.
    ''' </summary>
    Private Sub UpdateFlash()
        'If any alerts are being flashed we need the flash timer running, otherwise stop it to save resources:
        If moFlashingAlerts.Count > 0 Then
            moFlashTimer.Start()
        Else
            moFlashTimer.Stop()
        End If
    End Sub

#End Region

#Region "  Current Tab "

    ''' <summary>
    ''' Builds five tabs. Each one carries its ViewType in Tag, which TabChanged reads, and the enum
    ''' name in Name, which LoadSettings matches. Running and Paused set ParentListName to Active,
    ''' grouping them under that tab.
    ''' </summary>
    Private Sub InitTabs()
        Try
            Dim laItems As New List(Of DropDownItem)
            Dim loItem As DropDownItem

            'Add 'All':
            Dim loNewItem As DropDownItem = New DropDownItem()
            loNewItem.Name = ViewType.All.ToString
            loNewItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All")
            loNewItem.Tag = ViewType.All
            loNewItem.Width = 80
            loNewItem.ParentListName = ViewType.All.ToString
            loNewItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "All Alerts")
            loItem = loNewItem
            laItems.Add(loItem)

            'Add 'Active':
            loNewItem = New DropDownItem()
            loNewItem.Name = ViewType.Active.ToString
            loNewItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Active")
            loNewItem.Tag = ViewType.Active
            loNewItem.Width = 80
            loNewItem.ParentListName = ViewType.Active.ToString
            loNewItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Active Alerts")
            loItem = loNewItem
            laItems.Add(loItem)

            'Add 'Running':
            loNewItem = New DropDownItem()
            loNewItem.Name = ViewType.ActiveRunning.ToString
            loNewItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Running")
            loNewItem.Tag = ViewType.ActiveRunning
            loNewItem.Width = 80
            ' Running is grouped under the Active tab; Paused below is grouped the same way.
            loNewItem.ParentListName = ViewType.Active.ToString
            loNewItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Running Alerts")
            loItem = loNewItem
            laItems.Add(loItem)

            'Add 'Paused':
            loNewItem = New DropDownItem()
            loNewItem.Name = ViewType.ActivePaused.ToString
            loNewItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Paused")
            loNewItem.Tag = ViewType.ActivePaused
            loNewItem.Width = 80
            loNewItem.ParentListName = ViewType.Active.ToString
            loNewItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Paused Alerts")
            loItem = loNewItem
            laItems.Add(loItem)

            'Add 'Finished':
            loNewItem = New DropDownItem()
            loNewItem.Name = ViewType.Finished.ToString
            loNewItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Finished")
            loNewItem.Tag = ViewType.Finished
            loNewItem.Width = 80
            loNewItem.ParentListName = ViewType.Finished.ToString
            loNewItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Finished Alerts")
            loItem = loNewItem
            laItems.Add(loItem)

            'Assign to the menu:
            ddTabs.SetTabs(laItems)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Recomputes the button spans only when the cell's left or right edge moves, so redraws of the
    ''' same column skip image loading. The three normal buttons and the single dismiss button are
    ''' each centred in the cell.
    ''' </summary>
    Private Sub UpdateButtonLayout(ByVal poBoundingRect As System.Drawing.Rectangle)
        'Check columns widths:
        Dim loControlsColumnsRange As Types.Range(Of Integer) =
            New Types.Range(Of Integer)(poBoundingRect.Left, poBoundingRect.Right)
        If Not loControlsColumnsRange.Equals(moControlsColumnsRange) Then
            'Load images:
            Dim loButtonColor As Color = SharedSettingsHost.Instance.DisplaySettings.Styles.GridInlineButtonFace.FontColor
            Dim loEditImage As Image = APIPlus.Resources.GetMonocromeImage(PngResource.cmdEdit16x20, loButtonColor, False)
            Dim loPauseImage As Image = APIPlus.Resources.GetMonocromeImage(PngResource.cmdPause16x16, loButtonColor, False)
            Dim loPlayImage As Image = APIPlus.Resources.GetMonocromeImage(PngResource.cmdPlay16x16, loButtonColor, False)
            Dim loStopImage As Image = APIPlus.Resources.GetMonocromeImage(PngResource.cmdStop16x16, loButtonColor, False)

            'Add control images/columns:
            Dim liButtonGap As Integer = 6
            ' Example: a 120-pixel cell at Left 0 with 16-pixel images gives a total of
            ' 16+6+16+6+16 = 60 and a left of 30, so edit spans 30–46, pause/play 52–68 and stop
            ' 74–90.
            Dim liTotalWidth As Integer = loEditImage.Width + liButtonGap + loPauseImage.Width + liButtonGap + loStopImage.Width
            Dim liLeft As Integer = poBoundingRect.Left + (poBoundingRect.Width - liTotalWidth) / 2
            moEditButtonRange = New Types.Range(Of Integer)(liLeft, liLeft + loEditImage.Width)
            moPausePlayButtonRange = New Types.Range(Of Integer)(moEditButtonRange.End + liButtonGap, moEditButtonRange.End + liButtonGap + loPauseImage.Width)
            moFinishButtonRange = New Types.Range(Of Integer)(moPausePlayButtonRange.End + liButtonGap, moPausePlayButtonRange.End + liButtonGap + loStopImage.Width)

            Dim loCancelImage As Image = APIPlus.Resources.GetMonocromeImage(PngResource.Error16x16_Red, loButtonColor, False)
            ' With the same 120-pixel cell and a 16-pixel image, the dismiss button starts at
            ' (120-16)/2 = 52.
            liLeft = poBoundingRect.Left + (poBoundingRect.Width - loCancelImage.Width) / 2
            moDismissButtonRange = New Types.Range(Of Integer)(liLeft, liLeft + loCancelImage.Width)

            'Update range:
            moControlsColumnsRange = loControlsColumnsRange
        End If
    End Sub

    ''' <summary>
    ''' Returns the task ID and button under a point in the Task column, or an empty ID with 0 when
    ''' no enabled button is hit. The hit test uses the ranges from the last paint.
    ''' </summary>
    Private Function GetMouseControl(ByVal poLoc As System.Drawing.Point) As Tuple(Of String, Integer)
        Dim lsTaskID As String = String.Empty
        Dim liButton As Integer = 0

        'Get the specific task bar clicked (if any):
        Dim loHitInfo As DALLEDEX.T4Grid.HitInfo = pgTasks.ComputeHitInfo(poLoc)
        ' Only the Task column has buttons, so any other cell or empty space returns the empty
        ' result.
        If loHitInfo.Row IsNot Nothing AndAlso loHitInfo.Column.DataIndex = TaskGridData.Task Then
            Dim loTask As AlertTask = CType(loHitInfo.Row.RowData(TaskGridData.Task), AlertTask)

            ' A flashing row offers only the dismiss button, reported as Cancel.
            If loTask.Flash Then
                'Dismiss:
                If moDismissButtonRange.Contains(poLoc.X) Then
                    lsTaskID = CStr(loHitInfo.Row.RowData(TaskGridData.TaskID))
                    liButton = ControlButton.Cancel
                End If
            Else
                'Cancel:
                Dim llCancel As Boolean = True

                'Pause/Play:
                Dim llPause As Boolean = loTask.UpdateMessage.State = DALLEDEX.Automation.TaskDef.AutomationTaskState.Running OrElse
                                         loTask.UpdateMessage.State = DALLEDEX.Automation.TaskDef.AutomationTaskState.Paused

                'Close:
                Dim llClose As Boolean = loTask.UpdateMessage.State <> DALLEDEX.Automation.TaskDef.AutomationTaskState.Finished

                ' Edit can be hit in every state, because llCancel is always True. Pause/play can
                ' be hit only while Running or Paused, and the third slot unless the task is
                ' Finished. The ranges are checked from left to right.
                If moEditButtonRange.Contains(poLoc.X) AndAlso llCancel Then
                    lsTaskID = CStr(loHitInfo.Row.RowData(TaskGridData.TaskID))
                    liButton = ControlButton.Edit
                ElseIf moPausePlayButtonRange.Contains(poLoc.X) AndAlso llPause Then
                    lsTaskID = CStr(loHitInfo.Row.RowData(TaskGridData.TaskID))
                    liButton = ControlButton.Pause
                ElseIf moFinishButtonRange.Contains(poLoc.X) AndAlso llClose Then
                    lsTaskID = CStr(loHitInfo.Row.RowData(TaskGridData.TaskID))
                    ' The stop slot is reported as Play, and MouseUp turns it into
                    ' AutomationControl.Stop.
                    liButton = ControlButton.Play
                End If
            End If
        End If

        Return New Tuple(Of String, Integer)(lsTaskID, liButton)
    End Function

    ''' <summary>
    ''' The tab's Tag must be a ViewType. A failed cast is traced, and the view stays as it was.
    ''' </summary>
    Private Sub TabChanged(ByVal poDropDownItem As DropDownItem)
        Try
            menViewType = CType(poDropDownItem.Tag, ViewType)
            UpdateView()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

End Class
End Namespace
