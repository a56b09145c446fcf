''' <summary>
''' ICE iMpact: the dialect versions and the one-character message type code of each message
''' type this assembly can send over iMpact.
''' </summary>
Public Class ICEImpact

  Public Enum MessageVersion As Short
    None = 0
    V1 = 1
  End Enum

  ''' <summary>
  ''' The iMpact type code of a message type; "" when the type has no iMpact form (no message
  ''' of this assembly is an iMpact message, so every type gives "").
  ''' </summary>
  Public Shared Function GetICEMessageTypeCodeFromMessageType(ByVal penType As MessageType, ByVal penVersion As MessageVersion) As String
    Return String.Empty
  End Function

End Class

''' <summary>
''' LME Source: the inner message type code of each message type sent over LME Source.
''' </summary>
Public Class LMESource

  ''' <summary>
  ''' The LME Source type code of a message type; 0 when the type has no LME Source form.
  ''' Heartbeats are framed by the connection itself and need no code.
  ''' </summary>
  Public Shared Function GetLMESourceMessageTypeCodeFromMessageType(ByVal penType As MessageType) As Integer
    Return 0
  End Function

End Class
