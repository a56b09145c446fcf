''' <summary>
''' Wraps one Market together with the depth buffer and depth levels this subscriber wants, and
''' relays the market's events. A depth update is forwarded only when the market reports that its
''' change buffer is set for this item's buffer setting, and each forwarded update carries a flag
''' showing whether MarketIdent differs from the last one seen. When the market checks
''' subscriptions, this item merges its own settings into the ByRef values it receives, and the
''' market uses the combined result. DepthSubscribe and DepthUnsubscribe store the settings and push
''' them to the market.
''' </summary>
Public Class MarketSubscriptionItem
  ''' <summary>
  ''' Last MarketIdent seen, starting at 0. Example: updates with idents 5, 5, 7 give change flags
  ''' True, False, True.
  ''' </summary>
  Private miMarketIdent As Integer = 0
  Public Event MarketDepthUpdate(ByVal poMarket As Market, ByVal poDepth As MarketDepth, ByVal pblnIdentChanged As Boolean)
  Public Event MarketSettlement(ByVal poMarket As Market, ByVal poSettlement As MarketSettlement)
  Public Event MarketDetails(ByVal poMarket As Market)

  Public ReadOnly MarketID As String = ""
  Public ReadOnly ExchangeID As String = ""
  Public ReadOnly ContractID As String = ""
  Dim WithEvents moMarket As Market
  Private menDepthBuffer As DepthBuffer
  Private menDepthLevels As DepthLevels


  Public ReadOnly Property Market As Market
    Get
      Return moMarket
    End Get
  End Property

  Public ReadOnly Property DepthBuffer As DepthBuffer
    Get
      Return menDepthBuffer
    End Get
  End Property

  Public ReadOnly Property DepthLevels As DepthLevels
    Get
      Return menDepthLevels
    End Get
  End Property


  Public Sub New(ByVal market As Market, ByVal depthbuffer As DepthBuffer, ByVal depthlevels As DepthLevels)
    If market Is Nothing Then Throw New Exception("MarketListSubscriptionAdv::New Error:  Market can not be nothing.")

    menDepthLevels = depthlevels
    menDepthBuffer = depthbuffer
    ' These ReadOnly IDs can be set only in the constructor, so they stay fixed; Exchange and
    ' Contract must not be Nothing here.
    MarketID = market.MarketID
    ExchangeID = market.Exchange.ExchangeID
    ContractID = market.Contract.ContractID
    moMarket = market
  End Sub

  Private Sub moMarket_MarketDepthUpdate(ByVal poMarket As Market, ByVal poDepth As MarketDepth) Handles moMarket.MarketDepthUpdate
    ' Updates whose change buffer does not match this item's buffer setting are dropped and leave
    ' the stored ident unchanged.
    If poMarket.IsDepthBufferSet(menDepthBuffer, poDepth.ChangeBuffer) = True Then
      Dim lbIdentChanged As Boolean = False
      If poDepth.MarketIdent <> miMarketIdent Then
        miMarketIdent = poDepth.MarketIdent
        lbIdentChanged = True
      End If
      RaiseEvent MarketDepthUpdate(poMarket, poDepth, lbIdentChanged)
    End If
  End Sub

  Private Sub moMarket_MarketSettlement(ByVal poMarket As Market, ByVal poSettlement As MarketSettlement) Handles moMarket.MarketSettlement
    RaiseEvent MarketSettlement(poMarket, poSettlement)
  End Sub


  Private Sub moMarket_MarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moMarket.MarketCheckSubscription
    ' Each value is passed through DepthSubscribeAtLeast with this item's setting, and the result
    ' is written back to the caller's variables.
    penDepthBuffer = poMarket.DepthSubscribeAtLeast(menDepthBuffer, penDepthBuffer)
    penDepthLevels = poMarket.DepthSubscribeAtLeast(menDepthLevels, penDepthLevels)
  End Sub

  Private Sub moMarket_MarketDetails(ByVal poMarket As DALLEDEX.APIPlus.Market) Handles moMarket.MarketDetails
    RaiseEvent MarketDetails(poMarket)
  End Sub

  Public Sub DepthSubscribe()
    Me.Market.DepthSubscribe(menDepthBuffer, menDepthLevels)
    If Me.Market IsNot Nothing Then
      Trace.WriteLine("MarketSubscriptionItem::DepthSubscribe Market Subscribed: " & Me.Market.MarketID & _
                      " Buffer: " & menDepthBuffer.ToString & _
                      " Levels: " & menDepthLevels.ToString, "RTD")
    End If
  End Sub

  ''' <summary>
  ''' Replaces the stored settings before pushing them, so later subscription checks use the new
  ''' values; unlike the other overload, it writes no trace.
  ''' </summary>
  Public Sub DepthSubscribe(ByVal depthbuffer As DepthBuffer, ByVal depthlevels As DepthLevels)
    menDepthBuffer = depthbuffer
    menDepthLevels = depthlevels
    Me.Market.DepthSubscribe(menDepthBuffer, menDepthLevels)
  End Sub

  Public Sub DepthUnsubscribe()
    ' Zero is stored for both settings and sent to the market, so later subscription checks merge
    ' zero settings from this item.
    menDepthBuffer = 0
    menDepthLevels = 0
    Me.Market.DepthSubscribe(0, 0)
  End Sub
End Class
