' Defines an automation task, identified by ID, user and task type, whose Update takes a message
' and returns an IAutomationTask.
Imports DALLEDEX.Messages

Namespace Automation

    Public Interface IAutomationTask

        ReadOnly Property AutomationID As String

        ReadOnly Property UserID As String

        ReadOnly Property TaskType As AutomationTaskType

        ReadOnly Property UpdateMessage() As MsgAutomationUpdate

        Function Update(ByVal poMsg As Message) As IAutomationTask

    End Interface

End Namespace
