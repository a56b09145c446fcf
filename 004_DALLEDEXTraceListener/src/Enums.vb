' Numeric message type codes written into payloads, one category, and the Per periods used for
' once-only tracing.
Option Strict On
Option Explicit On

Friend Enum MessageCategory
	Misc = 0
End Enum

Friend Enum MessageType
	Heartbeat = &H0								'0 
	HeartbeatResponse = &H1				'1
	MessageArray = 50
	TraceSubscribe = 70
	TraceMessage = 71
End Enum

Friend Enum Per
	Hour
	Day
	Ever
End Enum
