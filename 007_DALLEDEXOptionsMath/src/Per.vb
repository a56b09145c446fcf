''' <summary>
''' Sets how long TraceOnce suppresses a repeated key: one hour, one day, or forever.
''' </summary>
Friend Enum Per
	Hour
	Day
	Ever
End Enum
