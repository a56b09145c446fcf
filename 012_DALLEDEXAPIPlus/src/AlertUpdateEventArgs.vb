''' <summary>
''' Carries one AlertTask, set once in the constructor, as the payload of an alert update event.
''' </summary>
Public Class AlertUpdateEventArgs
    Inherits EventArgs
    Public ReadOnly Property AlertTask As DALLEDEX.APIPlus.Automation.AlertTask

    Public Sub New(ByVal poAlertTask As DALLEDEX.APIPlus.Automation.AlertTask)
        Me.AlertTask = poAlertTask
    End Sub
End Class
