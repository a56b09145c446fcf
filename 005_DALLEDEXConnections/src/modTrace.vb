Option Explicit On
Imports System.Diagnostics

''' <summary>
''' Shared trace switch and the one timer thread that drives every connection of this process.
''' </summary>
Friend Module modTrace

    Friend goSwitchTrace As New TraceSwitch("TraceLevelSwitch", "Trace data")
    Friend goThread As New ConnectionThread

    Friend Sub InfoTrace(ByVal psMessage As String)
        Tracing.InfoTrace(psMessage)
    End Sub

End Module
