''' <summary>
''' The Eurex ETI template ID (the frame's message kind) of each ETI message type.
''' </summary>
Public Module EurexETI

  ''' <summary>
  ''' The template ID of an ETI message type; 0 for a type that is not an ETI message.
  ''' </summary>
  Public Function GetTemplateForMessageType(ByVal penType As MessageType) As Integer
    Select Case penType
      Case MessageType.EurexETISessionLogon : Return 10000
      Case MessageType.EurexETISessionLogonResponse : Return 10001
      Case MessageType.EurexETISessionLogout : Return 10002
      Case MessageType.EurexETISessionLogoutResponse : Return 10003
      Case MessageType.EurexETISubscribeResponse : Return 10005
      Case MessageType.EurexETIRetransmitResponse : Return 10009
      Case MessageType.EurexETIHeartbeat : Return 10011
      Case MessageType.EurexETISessionLogoutNotification : Return 10012
      Case MessageType.EurexETIConnectionGatewayRequest : Return 10020
      Case MessageType.EurexETIConnectionGatewayResponse : Return 10021
      Case MessageType.EurexETIHeartbeatNotification : Return 10023
      Case MessageType.EurexETISubscribe : Return 10025
      Case MessageType.EurexETIRetransmitOrderQuoteResponse : Return 10027
      Case MessageType.EurexETIThrottleUpdateNotification : Return 10028
      Case MessageType.EurexETIServiceAvailability : Return 10030
      Case MessageType.EurexETIRiskNotification : Return 10033
      Case MessageType.EurexETIGapFill : Return 10040
      Case Else : Return 0
    End Select
  End Function

End Module
