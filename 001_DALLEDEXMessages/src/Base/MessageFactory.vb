Partial Public MustInherit Class Message

  ''' <summary>
  ''' Makes the message of a received frame from its type, version and body. An unknown type
  ''' gives Nothing.
  ''' </summary>
  Public Shared Function GetMessageFromMessageType(ByVal piMsgType As Short, ByVal piMsgVer As Short, ByVal pbData() As Byte) As Message
    Select Case CType(piMsgType, MessageType)
      Case MessageType.MessageArray : Return New MessageArray(piMsgVer, pbData)
      Case MessageType.TwoFactorAuthentication : Return New Msg2FactorAuthentication(piMsgVer, pbData)
      Case MessageType.AuthenticationTokenRequest : Return New MsgAuthenticationTokenRequest(piMsgVer, pbData)
      Case MessageType.Authenticationtokenresponse : Return New MsgAuthenticationTokenResponse(piMsgVer, pbData)
      Case MessageType.changePassword : Return New MsgChangePassword(piMsgVer, pbData)
      Case MessageType.ChangePasswordResponse : Return New MsgChangePasswordResponse(piMsgVer, pbData)
      Case MessageType.Compressed : Return New MsgCompressed(piMsgVer, pbData)
      Case MessageType.Connecting : Return New MsgConnecting(piMsgVer, pbData)
      Case MessageType.ConnectionSettings : Return New MsgConnectionSettings(piMsgVer, pbData)
      Case MessageType.ControlDisconnecting : Return New MsgDisconnecting(piMsgVer, pbData)
      Case MessageType.Heartbeat : Return New MsgHeartbeat(piMsgVer, pbData)
      Case MessageType.HeartbeatResponse : Return New MsgHeartbeatResponse(piMsgVer, pbData)
      Case MessageType.Login : Return New MsgLogin(piMsgVer, pbData)
      Case MessageType.LoginResponse2 : Return New MsgLoginResponse2(piMsgVer, pbData)
      Case MessageType.MarketDepthSubscribe : Return New MsgMarketDepthSubscribe(piMsgVer, pbData)
      Case MessageType.MarketDepthSubscribeReject : Return New MsgMarketDepthSubscribeReject(piMsgVer, pbData)
      Case MessageType.MarketDepthTrade : Return New MsgMarketDepthTradeD(piMsgVer, pbData)
      Case MessageType.MarketDetails : Return New MsgMarketDetails(piMsgVer, pbData)
      Case MessageType.MarketDetailsMulti : Return New MsgMarketDetailsMulti(piMsgVer, pbData)
      Case MessageType.MarketFilterRequest : Return New MsgMarketFilterRequest(piMsgVer, pbData)
      Case MessageType.MarketHighLow : Return New MsgMarketHighLowD(piMsgVer, pbData)
      Case MessageType.MarketIdent : Return New MsgMarketIdent(piMsgVer, pbData)
      Case MessageType.MarketPriceLimits : Return New MsgMarketPriceLimitsD(piMsgVer, pbData)
      Case MessageType.MarketRFQ : Return New MsgMarketRFQ(piMsgVer, pbData)
      Case MessageType.MarketSettlement : Return New MsgMarketSettlementD(piMsgVer, pbData)
      Case MessageType.MissingResource : Return New MsgMissingResource(piMsgVer, pbData)
      Case MessageType.NetworkMonitorBeacon : Return New MsgNetworkMonitorBeacon(piMsgVer, pbData)
      Case MessageType.NetworkMonitorTimingResponse : Return New MsgNetworkMonitorTimingResponse(piMsgVer, pbData)
      Case MessageType.Notification : Return New MsgNotification(piMsgVer, pbData)
      Case MessageType.RawData : Return New MsgRawData(piMsgVer, pbData)
      Case MessageType.SubscriptionCount : Return New MsgSubscriptionCount(piMsgVer, pbData)
      Case MessageType.UserAccounts : Return New MsgUserAccounts(piMsgVer, pbData)
      Case MessageType.UserSettings : Return New MsgUserSettings(piMsgVer, pbData)
      Case Else : Return Nothing
    End Select
  End Function

  Public Shared Function GetMessageFromMessageType(ByVal penMsgType As MessageType, ByVal piMsgVer As Short, ByVal pbData() As Byte) As Message
    Return GetMessageFromMessageType(CShort(penMsgType), piMsgVer, pbData)
  End Function

End Class
