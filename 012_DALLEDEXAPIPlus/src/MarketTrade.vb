' Holds one market's most recent trade: the message trade record plus running volume totals for
' the last regular trade and the last spread trade. Instances come from a plain constructor, a
' copy, a copy overlaid with snapshot fields, a trade message chained to the previous MarketTrade,
' or GenerateTrade from a depth message. Read-only properties expose these values, build
' PriceVolume objects on demand, and work out net change against the settlements from
' Market.GetSettlement. Host.Settings.LastTradeSpd and LastTradeTotalVolume choose which figures
' the display properties return.
Imports System.Drawing
Imports DALLEDEX.Messages

Public Class MarketTrade
Public ReadOnly Host As Host
Public ReadOnly Market As Market

''' <summary>
''' Backing trade record that most properties read from; it starts as a new empty trade.
''' </summary>
Private moTrade As New MsgContractTradeD2.Trade
''' <summary>
''' Running volume of consecutive spread trades at the same price; it resets to the single trade's
''' volume when the price changes.
''' </summary>
Private miLastTradeSpdTotalVolume As Integer
Private miLastTradeSpdVolume As Integer
Private moLastTradeSpdPrice As Price?
''' <summary>
''' Running volume of consecutive regular trades at the same last-trade price.
''' </summary>
Private miLastTradeTotalVolume As Integer

Friend Sub New(poHost As Host, poMarket As Market)
  Me.Host = poHost
  Me.Market = poMarket
End Sub

Friend Sub New(poTrade As MarketTrade)
  Me.Host = poTrade.Host
  Me.Market = poTrade.Market
  Me.moTrade = poTrade.moTrade
  Me.miLastTradeSpdTotalVolume = poTrade.miLastTradeSpdTotalVolume
  Me.miLastTradeSpdVolume = poTrade.miLastTradeSpdVolume
  Me.moLastTradeSpdPrice = poTrade.moLastTradeSpdPrice
  Me.miLastTradeTotalVolume = poTrade.miLastTradeTotalVolume
End Sub
Friend Sub New(poTrade As MarketTrade, poMessage As MsgContractSnapshotResponseD, poItem As MsgContractSnapshotResponseD.Market)
  Me.Host = poTrade.Host
  Me.Market = poTrade.Market
  Me.moTrade = poTrade.moTrade
  Me.miLastTradeSpdTotalVolume = poTrade.miLastTradeSpdTotalVolume
  Me.miLastTradeSpdVolume = poTrade.miLastTradeSpdVolume
  Me.moLastTradeSpdPrice = poTrade.moLastTradeSpdPrice
  Me.miLastTradeTotalVolume = poTrade.miLastTradeTotalVolume
  ' Only the groups the snapshot flags as included overwrite the copied values; the others keep
  ' the source trade's figures. Running totals restart at the snapshot's single-trade volume.
  If poMessage.Include.HasFlag(SnapshotInclude.LastTrade) Then
    moTrade.LastTradePrice = poItem.LastTradePrice.GetValueOrDefault
    moTrade.LastTradeVolume = poItem.LastTradeVolume
    miLastTradeTotalVolume = poItem.LastTradeVolume
    moLastTradeSpdPrice = poItem.LastTradeSpdPrice.GetValueOrDefault
    miLastTradeSpdVolume = poItem.LastTradeSpdVolume
    miLastTradeSpdTotalVolume = poItem.LastTradeSpdVolume

    moTrade.Time = poItem.LastTradeTime

  End If
  If poMessage.Include.HasFlag(SnapshotInclude.Volume) Then
    moTrade.TotalTradedVolume = poItem.TotalTradedVolume
    moTrade.TotalTradeCount = poItem.TotalTradeCount
  End If

End Sub


  Friend Sub New(poHost As Host, poMarket As Market, poMessage As MsgContractTradeD2.Trade, poPreviousTrade As MarketTrade)
  Me.Host = poHost
  Me.Market = poMarket
  moTrade = poMessage
  ' A negative total is treated as missing and rebuilt from the previous total; e.g. previous 500
  ' plus this trade's 20 gives 520.
  If (Not poPreviousTrade Is Nothing) AndAlso (moTrade.TotalTradedVolume < 0) Then moTrade.TotalTradedVolume = poPreviousTrade.TotalTradedVolume + moTrade.LastTradeVolume
  ' A spread trade always updates the spread fields. It replaces the regular last trade only when
  ' the previous trade had no regular trade with volume.
  If moTrade.DueToSpread Then
    moLastTradeSpdPrice = moTrade.LastTradePrice
    miLastTradeSpdVolume = moTrade.LastTradeVolume
    ' Equals is false when the previous spread price is Nothing, so the total restarts. Example:
    ' previous total 30 at the same price plus 10 gives 40; at another price it gives 10.
    If (Not poPreviousTrade Is Nothing) AndAlso (poPreviousTrade.moLastTradeSpdPrice.Equals(moTrade.LastTradePrice)) Then
      miLastTradeSpdTotalVolume = poPreviousTrade.LastTradeSpdTotalVolume + moTrade.LastTradeVolume
    Else
      miLastTradeSpdTotalVolume = moTrade.LastTradeVolume
    End If
    ' The previous regular trade and its total are carried forward so a spread trade does not
    ' overwrite them. Without a previous trade, this spread trade's price and volume also stand as
    ' the regular last trade.
    If (Not poPreviousTrade Is Nothing) AndAlso (poPreviousTrade.moTrade.LastTradeVolume > 0) Then
      moTrade.LastTradePrice = poPreviousTrade.moTrade.LastTradePrice
      moTrade.LastTradeVolume = poPreviousTrade.moTrade.LastTradeVolume
      miLastTradeTotalVolume = poPreviousTrade.miLastTradeTotalVolume
    Else
      miLastTradeTotalVolume = moTrade.LastTradeVolume
    End If
  Else
    ' A regular trade updates both the spread and the regular figures. Each running total grows
    ' only while its price matches the previous trade's.
    moLastTradeSpdPrice = moTrade.LastTradePrice
    miLastTradeSpdVolume = moTrade.LastTradeVolume
    If (Not poPreviousTrade Is Nothing) AndAlso (poPreviousTrade.moLastTradeSpdPrice.Equals(moTrade.LastTradePrice)) Then
      miLastTradeSpdTotalVolume = poPreviousTrade.LastTradeSpdTotalVolume + moTrade.LastTradeVolume
    Else
      miLastTradeSpdTotalVolume = moTrade.LastTradeVolume
    End If
    If (Not poPreviousTrade Is Nothing) AndAlso (poPreviousTrade.moTrade.LastTradePrice.Equals(moTrade.LastTradePrice)) Then
      miLastTradeTotalVolume = poPreviousTrade.LastTradeTotalVolume + moTrade.LastTradeVolume
    Else
      miLastTradeTotalVolume = moTrade.LastTradeVolume
    End If
  End If
End Sub

Public ReadOnly Property Time As Date
  Get
    Return moTrade.Time
  End Get
End Property

Public ReadOnly Property TotalTradedVolume As Integer
  Get
    Return moTrade.TotalTradedVolume
  End Get
End Property

Public ReadOnly Property TotalTradeCount As Integer
  Get
    Return moTrade.TotalTradeCount
  End Get
End Property

Private moLastTrade As PriceVolume
Public ReadOnly Property LastTrade As PriceVolume
  Get
    ' Built on first read and cached. A zero volume gives an empty PriceVolume, which the
    ' net-change methods treat as "no trade".
    If moLastTrade Is Nothing Then
      If moTrade.LastTradeVolume > 0 Then
        moLastTrade = New PriceVolume(Market, moTrade.LastTradePrice, moTrade.LastTradeVolume, 0, False)
      Else
        moLastTrade = New PriceVolume()
      End If
    End If
    Return moLastTrade
  End Get
End Property
Public ReadOnly Property LastTradeTotalVolume As Integer
  Get
    Return miLastTradeTotalVolume
  End Get
End Property

Private moLastTradeSpd As PriceVolume
Public ReadOnly Property LastTradeSpd As PriceVolume
  Get
    ' Same lazy caching as LastTrade, but based on the spread price and volume.
    If moLastTradeSpd Is Nothing Then
      If miLastTradeSpdVolume > 0 Then
        moLastTradeSpd = New PriceVolume(Market, moLastTradeSpdPrice, miLastTradeSpdVolume, 0, False)
      Else
        moLastTradeSpd = New PriceVolume()
      End If
    End If
    Return moLastTradeSpd
  End Get
End Property
Public ReadOnly Property LastTradeSpdTotalVolume As Integer
  Get
    Return miLastTradeSpdTotalVolume
  End Get
End Property

Public ReadOnly Property DueToSpread As Boolean
  Get
    Return moTrade.DueToSpread
  End Get
End Property
Public ReadOnly Property AtBidOrOffer As BidOffer
  Get
    Return moTrade.AtBidOrOffer
  End Get
End Property

#Region "Calculated Values: Net Change"
Private moNetChangeSettlement As Price?
Private moNetChangeHeldSettlement As Price?
Private moNetChangeSessionSettlement As Price?

Private moNetChange As Price?
Private mdecNetChgPct As Decimal
Public ReadOnly Property NetChange As Price?
  Get
    CalcNetChange()
    Return moNetChange
  End Get
End Property
Public ReadOnly Property NetChangePercent As Decimal
  Get
    CalcNetChange()
    Return mdecNetChgPct
  End Get
End Property


Private moNetChangeHeld As Price?
Private mdecNetChgHeldPct As Decimal
Public ReadOnly Property NetChangeHeld As Price?
  Get
    CalcNetChangeHeld()
    Return moNetChangeHeld
  End Get
End Property
Public ReadOnly Property NetChangeHeldPercent As Decimal
  Get
    CalcNetChangeHeld()
    Return mdecNetChgHeldPct
  End Get
End Property

Private moNetChangeSession As Price?
Private mdecNetChgSessionPct As Decimal
Public ReadOnly Property NetChangeSession As Price?
  Get
    CalcNetChangeSession()
    Return moNetChangeSession
  End Get
End Property
Public ReadOnly Property NetChangeSessionPercent As Decimal
  Get
    CalcNetChangeSession()
    Return mdecNetChgSessionPct
  End Get
End Property

''' <summary>
''' Recomputes only when nothing is cached or the display settlement changed. If the result is
''' Nothing, it recomputes on every read. Net change is the chosen last price minus the settlement,
''' with a missing settlement counted as its default.
''' </summary>
Private Sub CalcNetChange()
  Dim oCurrentSettlement As MarketSettlement = Me.Market.GetSettlement
  Dim mnCurrentSettlement As Price? = oCurrentSettlement.DisplaySettlement


  If Me.moNetChange Is Nothing OrElse Not mnCurrentSettlement.Equals(Me.moNetChangeSettlement) Then
    Me.moNetChangeSettlement = mnCurrentSettlement
    If Me.Host.Settings.LastTradeSpd Then
      If (Not Me.LastTradeSpd.IsEmpty) AndAlso Me.LastTradeSpd.Volume > 0 Then
        ' The spread price is used only with volume above zero; otherwise the net change is
        ' Nothing.
        Me.moNetChange = Me.LastTradeSpd.Price.Value - mnCurrentSettlement.GetValueOrDefault
      Else
        Me.moNetChange = Nothing
      End If
    Else
      If Not Me.LastTrade.IsEmpty Then
        Me.moNetChange = Me.LastTrade.Price.Value - mnCurrentSettlement.GetValueOrDefault
      Else
        Me.moNetChange = Nothing
      End If
    End If

    ' Dividing by the absolute settlement keeps the sign of the change; e.g. price 102 against
    ' settlement 100 gives change 2 and 2%, and against -50 a change of 5 gives 10%. A zero
    ' settlement gives 0% instead of a division error.
    If mnCurrentSettlement.GetValueOrDefault <> 0 Then
      Me.mdecNetChgPct = CDec(Me.moNetChange.GetValueOrDefault / Price.Abs(mnCurrentSettlement.GetValueOrDefault) * 100)
    Else
      Me.mdecNetChgPct = 0
    End If
  End If
End Sub
''' <summary>
''' Same logic as CalcNetChange, but against the held settlement with its own cache fields.
''' </summary>
Private Sub CalcNetChangeHeld()
  Dim oCurrentSettlement As MarketSettlement = Me.Market.GetSettlement
  Dim mnCurrentSettlement As Price? = oCurrentSettlement.DisplayHeldSettlement


  If Me.moNetChangeHeld Is Nothing OrElse Not mnCurrentSettlement.Equals(Me.moNetChangeHeldSettlement) Then
    Me.moNetChangeHeldSettlement = mnCurrentSettlement
    If Me.Host.Settings.LastTradeSpd Then
      If (Not Me.LastTradeSpd.IsEmpty) AndAlso Me.LastTradeSpd.Volume > 0 Then
        Me.moNetChangeHeld = Me.LastTradeSpd.Price.Value - mnCurrentSettlement.GetValueOrDefault
      Else
        Me.moNetChangeHeld = Nothing
      End If
    Else
      If Not Me.LastTrade.IsEmpty Then
        Me.moNetChangeHeld = Me.LastTrade.Price.Value - mnCurrentSettlement.GetValueOrDefault
      Else
        Me.moNetChangeHeld = Nothing
      End If
    End If

    If mnCurrentSettlement.GetValueOrDefault <> 0 Then
      Me.mdecNetChgHeldPct = CDec(Me.moNetChangeHeld.GetValueOrDefault / Price.Abs(mnCurrentSettlement.GetValueOrDefault) * 100)
    Else
      Me.mdecNetChgHeldPct = 0
    End If
  End If
End Sub


''' <summary>
''' Same logic as CalcNetChange, but against the session settlement with its own cache fields.
''' </summary>
Private Sub CalcNetChangeSession()
  Dim oCurrentSettlement As MarketSettlement = Me.Market.GetSettlement
  Dim mnCurrentSettlement As Price? = oCurrentSettlement.DisplaySessionSettlement


  If Me.moNetChangeSession Is Nothing OrElse Not mnCurrentSettlement.Equals(Me.moNetChangeSessionSettlement) Then
    Me.moNetChangeSessionSettlement = mnCurrentSettlement
    If Me.Host.Settings.LastTradeSpd Then
      If (Not Me.LastTradeSpd.IsEmpty) AndAlso Me.LastTradeSpd.Volume > 0 Then
        Me.moNetChangeSession = Me.LastTradeSpd.Price.Value - mnCurrentSettlement.GetValueOrDefault
      Else
        Me.moNetChangeSession = Nothing
      End If
    Else
      If Not Me.LastTrade.IsEmpty Then
        Me.moNetChangeSession = Me.LastTrade.Price.Value - mnCurrentSettlement.GetValueOrDefault
      Else
        Me.moNetChangeSession = Nothing
      End If
    End If

    If mnCurrentSettlement.GetValueOrDefault <> 0 Then
      Me.mdecNetChgSessionPct = CDec(Me.moNetChangeSession.GetValueOrDefault / Price.Abs(mnCurrentSettlement.GetValueOrDefault) * 100)
    Else
      Me.mdecNetChgSessionPct = 0
    End If
  End If
End Sub

#End Region
#Region "Calculated Values: Misc Display Values"

''' <summary>
''' Two settings pick one of four values: the running total or the single trade's volume, each for
''' either spread trades or regular trades.
''' </summary>
Public ReadOnly Property DisplayLastTradeVolume As Integer
  Get
    If Host.Settings.LastTradeTotalVolume Then
      If Host.Settings.LastTradeSpd Then Return LastTradeSpdTotalVolume
      Return LastTradeTotalVolume
    Else
      If Host.Settings.LastTradeSpd Then Return LastTradeSpd.Volume
      Return LastTrade.Volume
    End If
  End Get
End Property


Public ReadOnly Property DisplayLastTradePriceString As String
  Get
    Return Price.ToDisplay(Me.Market, DisplayLastTradePrice)
  End Get
End Property
Public ReadOnly Property DisplayLastTradePrice As Price?
  Get
    If Host.Settings.LastTradeSpd Then Return LastTradeSpd.Price
    Return LastTrade.Price
  End Get
End Property

Public ReadOnly Property DisplayNetChange As String
  Get
    Return Price.ToDisplay(Me.Market, Me.NetChange, PriceDisplayOption.WithPlusMinus)
  End Get
End Property
Public ReadOnly Property DisplayNetChangePercent As String
  Get
    ' An empty string means no net change is available. The plus sign is added by hand because F2
    ' formatting shows only minus; e.g. 2 gives "+2.00%" and -1.5 gives "-1.50%".
    If Not Me.NetChange.HasValue Then Return ""
    Dim dblValue As Double = Convert.ToDouble(Me.NetChangePercent)
    If dblValue > 0 Then Return String.Format("+{0:F2}%", dblValue)
    Return String.Format("{0:F2}%", dblValue)
  End Get
End Property

Public ReadOnly Property NetChangeColor As Color
  Get
    ' Black covers both "no value" and "no change"; the theme's high and low colors mark rises and
    ' falls.
    If Not Me.NetChange.HasValue OrElse Me.NetChange = 0 Then
      Return Color.Black
    ElseIf Me.NetChange > 0 Then
      Return Theme.Instance.Styles.HighDisplay.FontColor
    Else
      Return Theme.Instance.Styles.LowDisplay.FontColor
    End If
  End Get
End Property

#End Region


''' <summary>
''' Returns a new MarketTrade only for the first depth message or when the depth's total traded
''' volume exceeds the current one. Otherwise it returns Nothing; e.g. current 500 and depth 500
''' gives Nothing, while depth 520 gives a new trade.
''' </summary>
Friend Function GenerateTrade(poDepth As MsgMarketDepthD, pbFirst As Boolean) As MarketTrade
  Dim oReturn As MarketTrade = Nothing
  Dim oDepthTrade As MsgMarketDepthD.TradeData = poDepth.GetTrade
  If pbFirst OrElse (oDepthTrade.TotalTradedVolume > Me.moTrade.TotalTradedVolume) Then
    oReturn = New MarketTrade(Me.Host, Me.Market)

    ' Running totals come straight from the depth data rather than being accumulated, unlike the
    ' message-chaining constructor.
    oReturn.moTrade.LastTradePrice = oDepthTrade.LastTradePrice.GetValueOrDefault
    oReturn.moTrade.LastTradeVolume = oDepthTrade.LastTradeVolume
    oReturn.miLastTradeTotalVolume = oDepthTrade.LastTradeTotalVolume

    oReturn.moLastTradeSpdPrice = oDepthTrade.LastTradeSpdPrice
    oReturn.miLastTradeSpdVolume = oDepthTrade.LastTradeSpdVolume
    oReturn.miLastTradeSpdTotalVolume = oDepthTrade.LastTradeSpdTotalVolume

    oReturn.moTrade.TotalTradedVolume = oDepthTrade.TotalTradedVolume
    oReturn.moTrade.TotalTradeCount = oDepthTrade.TotalTradeCount
    oReturn.moTrade.Time = poDepth.Time
    oReturn.moTrade.DueToSpread = oDepthTrade.DueToSpread
    oReturn.moTrade.AtBidOrOffer = oDepthTrade.AtBidOrOffer
    ' This assignment overwrites the depth message time set above, so the trade data's own time is
    ' the one kept.
    oReturn.moTrade.Time = oDepthTrade.Time

  End If
  Return oReturn
End Function

End Class
