Option Explicit On

''' <summary>
''' The kind of a connection log entry, stored as one byte in each record of a .T4ConnectionLog.
''' </summary>
Public Enum LogMessageType As Byte
    ''' <summary>An outgoing message.</summary>
    Send = 0
    ''' <summary>The same entry as Send: connections log outgoing messages as Send, and the
    ''' structured writer marks Sent entries "OUT".</summary>
    Sent = Send
    ''' <summary>An incoming message.</summary>
    Receive = 1
    ''' <summary>The log was renamed; the record's data is the new name in ASCII.</summary>
    Rename = 2
    ''' <summary>The peer's identity became known.</summary>
    PeerIdentity = 3
    ''' <summary>The user's identity (firm, username) became known; with time 0, the file header.</summary>
    Identity = 4
End Enum

''' <summary>
''' Receives each logged message as a structured event (see ConnectionLogging.Writer).
''' </summary>
Public Interface IConnectionLogWriter
    Sub Write(ByVal poEvent As ConnectionLogEvent)
End Interface
