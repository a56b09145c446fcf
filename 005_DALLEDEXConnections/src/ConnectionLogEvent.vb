Imports DALLEDEX.Messages
''' <summary>
''' Defines an event class for log entries that are to be emitted structured to an event logger.
''' </summary>
Public Class ConnectionLogEvent
    ''' <summary>
    ''' Time is the UTC time at which the entry was queued.
    ''' </summary>
    Public Time As DateTime
    Public SessionID As String = ""
    Public RemoteSessionID As String = ""
    Public ConnectionName As String = ""
    Public Server As Boolean
    ''' <summary>
    ''' "OUT" for Sent entries, and "IN" for every other type.
    ''' </summary>
    Public Direction As String = ""
    Public MessageType As MessageType
    Public MessageVersion As Short
    ''' <summary>
    ''' Scrubbed bytes as kept by the queued entry.
    ''' </summary>
    Public Data() As Byte
    Public IsFIX As Boolean
    Public OurApplication As Application
    Public PeerApplication As Application
    Public PeerHostName As String = ""
    Public PeerProcessID As String = ""
    Public Firm As String = ""
    Public Username As String = ""
End Class
