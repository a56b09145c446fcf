' Wraps an alert's task definition together with its latest automation update message and the time
' it was submitted, and exposes display values and the IAutomationTask members. An instance is not
' changed after construction. Update builds a fresh AlertTask that keeps the same definition and
' submit time but carries the new message, so callers must replace their stored reference with the
' returned task. The module adds a test for whether an alert's task type is MarketWatch.
Imports System
Imports DALLEDEX.Messages

Namespace Automation
  Public Class AlertTask
    Implements IAutomationTask

    Public ReadOnly Property AlertDefinition() As DALLEDEX.Automation.TaskDef.AutomationTaskDef

    Public ReadOnly Property SubmitTime() As Date

    Public Sub New(ByVal poAlert As DALLEDEX.Automation.TaskDef.AutomationTaskDef, ByVal poUpdateMessage As MsgAutomationUpdate, ByVal pdtSubmitTime As Date)
      Me.AlertDefinition = poAlert
      Me.UpdateMessage = poUpdateMessage
      Me.SubmitTime = pdtSubmitTime
    End Sub

    Public ReadOnly Property Flash() As Boolean
      Get
        ' The alert flashes only while the latest update reports the Active state.
        Return UpdateMessage.State = AutomationTaskState.Active
      End Get
    End Property

    Public ReadOnly Property Description() As String
      Get
        Return AlertDefinition.GetDescription()
      End Get
    End Property

    Public ReadOnly Property Color() As System.Drawing.Color
      Get
        Return AlertDefinition.AlertDetailConfig.AlertColor
      End Get
    End Property

    Public ReadOnly Property AutomationID() As String Implements IAutomationTask.AutomationID
      Get
        Return UpdateMessage.AutomationID
      End Get
    End Property

    Public ReadOnly Property UserID() As String Implements IAutomationTask.UserID
      Get
        Return UpdateMessage.UserID
      End Get
    End Property

    Public ReadOnly Property TaskType() As AutomationTaskType Implements IAutomationTask.TaskType
      Get
        Return AlertDefinition.TaskType
      End Get
    End Property

    Public ReadOnly Property UpdateMessage() As DALLEDEX.Messages.MsgAutomationUpdate Implements IAutomationTask.UpdateMessage

    Public Function Update(ByVal poMsg As DALLEDEX.Messages.Message) As IAutomationTask Implements IAutomationTask.Update
      ' Only an automation update message can advance the task. A null or any other message type
      ' is traced as an error and Nothing is returned, and the current task stays as it was.
      If TypeOf poMsg Is MsgAutomationUpdate Then
        Return New AlertTask(AlertDefinition, CType(poMsg, MsgAutomationUpdate), SubmitTime)
      ElseIf poMsg Is Nothing Then
        Tracing.ErrorTrace("AlertTask.Update(), poMsg must not be null.")
      Else
        Tracing.ErrorTrace("AlertTask.Update(), poMsg must be of type MsgAutomationUpdate. Was: {0}", poMsg.GetType())
      End If
      Return Nothing

    End Function

  End Class

  Public Module AlertTaskExtensions

#Region "AlertTask Extensions"

    Public Function GetIsMarketAlert(ByVal poTask As AlertTask) As Boolean

      ' Any other task type falls through to the function's implicit default return, which is
      ' False.
      If poTask.TaskType = AutomationTaskType.MarketWatch Then
        Return True
      End If

    End Function

#End Region


  End Module

End Namespace
