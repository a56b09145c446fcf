' Event data that carries one TaskBase, given to the constructor and read back through the
' read-only Task property.
Imports DALLEDEX.APIPlus.Automation.Local.Tasks

Namespace Automation.Local.EventArgs
    Public Class TaskEventArgs
        Inherits System.EventArgs

        Private moTask As TaskBase

        Public Sub New(ByVal task As TaskBase)
            moTask = task
        End Sub

        Public ReadOnly Property Task As TaskBase
            Get
                Return moTask
            End Get
        End Property
    End Class
End Namespace
