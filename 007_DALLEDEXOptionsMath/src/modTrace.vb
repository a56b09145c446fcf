''' <summary>
''' Holds string constants for trace category labels and a shared TraceSwitch, whose name matches
''' the switch in Tracing, so both read their trace level from the same configured setting.
''' </summary>
Friend Module modTrace

	Friend Const gcsCatagory As String = "T4OptionsMath"
	Friend Const gcsWarningCatagory As String = "Warning"
	Friend Const gcsErrorCatagory As String = "Error"
	Friend Const gcsTimingCatagory As String = "Timing"
	Friend Const gcsEMailCatagory As String = "EMail"
	Friend Const gcsSQLCatagory As String = "SQL"
	Friend Const gcsSQLWarningCatagory As String = "SQLWarning"
	Friend Const gcsSQLErrorCatagory As String = "SQLError"

	Friend goSwitchTrace As New System.Diagnostics.TraceSwitch("TraceLevelSwitch", "Trace data")

End Module
