' Real market that turns its depth and market-by-order subscription state into messages for the
' host, filled with the market, exchange, contract and group from the stored details. Each
' overridden method sends its message, then clears the local book once the feed is no longer
' requested.
Imports System.Diagnostics

Public Class MarketReal
    Inherits Market

    Friend Sub New(ByVal poHost As Host, ByVal poContract As Contract, ByVal poDetails As Messages.MsgMarketDetails)
        MyBase.New(poHost, poContract, poDetails, MarketType.Real)

        ' Each real market built is counted in the host's performance figures.
        poHost.Performance.IncrementMarketLoaded()
    End Sub

    Protected Overrides Sub SubscribeToDepth()
        Trace.WriteLine("Market::SubscribeToDepth Market: [" & moDetails.MarketID & "], Buffer: " & menDepthBuffer.ToString & ", Levels: " & menDepthLevels.ToString, "T4APIPlus")

        Dim moMessage As Messages.MsgMarketDepthSubscribe

        moMessage = New Messages.MsgMarketDepthSubscribe
        moMessage.MarketID = moDetails.MarketID
        moMessage.ExchangeID = moDetails.ExchangeID
        moMessage.ContractID = moDetails.ContractID
        moMessage.Group = moDetails.Group

        moMessage.DepthBuffer = menDepthBuffer
        moMessage.DepthLevels = menDepthLevels
        ' The message carries the current buffer and levels, so zero values act as a depth
        ' unsubscribe.
        moHost.SendMessage(moMessage, False)

        ' Depth is cleared only when the buffer is zero and the contract's quote feed is not
        ' subscribed; otherwise the existing depth stays.
        If (CInt(menDepthBuffer) = 0 AndAlso (Not Me.Contract.QuoteFeedSubscribed)) Then
            ClearDepth()
        End If
    End Sub

    Protected Overrides Sub SubscribeToMBO()
        Trace.WriteLine("Market::SubscribeToMBO Market: [" & moDetails.MarketID & "], Subscribe: " & mbMBOFeed.ToString, "T4APIPlus")

        Dim moMessage As Messages.MsgMarketByOrderSubscribe = New Messages.MsgMarketByOrderSubscribe
        moMessage.MarketID = moDetails.MarketID
        moMessage.ExchangeID = moDetails.ExchangeID
        moMessage.ContractID = moDetails.ContractID
        moMessage.Group = moDetails.Group

        moMessage.Subscribe = mbMBOFeed
        moHost.SendMessage(moMessage, False)

        ' Turning the feed off also clears the market-by-order data held locally.
        If Not mbMBOFeed Then
            ClearMBO()
        End If
    End Sub

End Class
