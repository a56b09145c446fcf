' Wraps an automation task definition and its update message so they can be handled as an
' IAutomationTask. TaskType comes from the definition, while AutomationID and UserID return
' Nothing. Update ignores the message and returns Nothing, so callers get no new task from it.
Imports DALLEDEX.Automation.TaskDef
Imports DALLEDEX.Messages

Namespace Automation
    Public Class OrderTask
        Implements IAutomationTask

        Public Sub New(ByVal poTask As AutomationTaskDef,
                       ByVal poUpdateMessage As MsgAutomationUpdate)

            Me._TaskDefinition = poTask
            Me._UpdateMessage = poUpdateMessage

        End Sub

        Public ReadOnly Property AutomationID As String Implements IAutomationTask.AutomationID
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property UserID As String Implements IAutomationTask.UserID
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property TaskType As AutomationTaskType Implements IAutomationTask.TaskType
            Get
                Return Me.TaskDefinition.TaskType
            End Get
        End Property

        ''' <summary>
        ''' Auto-implemented read-only properties, set once through their backing fields in the
        ''' constructor.
        ''' </summary>
        Public ReadOnly Property TaskDefinition As AutomationTaskDef

        Public ReadOnly Property UpdateMessage As MsgAutomationUpdate Implements IAutomationTask.UpdateMessage

        Public Function Update(poMsg As Message) As IAutomationTask Implements IAutomationTask.Update
            Return Nothing
        End Function


    End Class
End Namespace
