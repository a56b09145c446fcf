''' <summary>
''' A class combining recent trade and chart history data for the same trade.
''' </summary>
Public Class MarketHistoryTrade

	''' <summary>
	''' Host is read by the Display properties for the current settings, and Market is passed to
	''' each PriceVolume and each price display built here.
	''' </summary>
	Public ReadOnly Host As Host
	Public ReadOnly Market As Market
	''' <summary>
	''' The item keeps two parallel views of the last trade. The Spd fields include entries caused
	''' by the spread, and the plain LastTrade fields hold only ordinary trades. Each total volume
	''' sums consecutive volumes at the same price.
	''' </summary>
	Public ReadOnly LastTradeSpdPrice As Price?
	Public ReadOnly LastTradeSpdVolume As Integer
	Public ReadOnly LastTradePrice As Price?
	Public ReadOnly LastTradeVolume As Integer
	Public ReadOnly LastTradeTotalVolume As Integer
	Public ReadOnly Property Time As DateTime
	Public ReadOnly Property TotalTradedVolume As Integer
	Public ReadOnly Property TotalTradeCount As Integer
	Public ReadOnly Property LastTradeSpdTotalVolume As Integer
	Public ReadOnly Property DueToSpread As Boolean
	Public ReadOnly Property AtBidOrOffer As BidOffer


	''' <summary>
	''' Independent method of creating a MarketHistoryTrade item that is empty.
	''' </summary>
	''' <param name="poHost"></param>
	''' <param name="poMarket"></param>
	Public Sub New(poHost As Host, poMarket As Market)
		' Only Host and Market are set, so all volumes are zero and all prices are empty.
		' LastTrade and LastTradeSpd then return a default PriceVolume.
		Me.Host = poHost
		Me.Market = poMarket
	End Sub

	''' <summary>
	''' This constructor can be used to convert a simple market trade into a extended trade.
	''' </summary>
	''' <param name="poTrade"></param>
	Public Sub New(poHost As Host, poTrade As MarketTrade)
		' Copies each value from the trade as it is, with no accumulation against earlier trades.
		Me.Host = poHost
		Me.Market = poTrade.Market
		Me._DueToSpread = poTrade.DueToSpread
		Me._AtBidOrOffer = poTrade.AtBidOrOffer
		Me._Time = poTrade.Time
		Me.LastTradePrice = poTrade.LastTrade.Price
		Me.LastTradeVolume = poTrade.LastTrade.Volume
		Me.LastTradeSpdPrice = poTrade.LastTradeSpd.Price
		Me.LastTradeSpdVolume = poTrade.LastTradeSpd.Volume
		Me.LastTradeTotalVolume = poTrade.LastTradeTotalVolume
		Me._LastTradeSpdTotalVolume = poTrade.LastTradeSpdTotalVolume
		Me._TotalTradedVolume = poTrade.TotalTradedVolume
	End Sub

	''' <summary>
	''' Builds one step of a running history. poPreviousTrade is the item built from the preceding
	''' chart entry, or Nothing for the first one, and the totals continue from it.
	''' </summary>
	Public Sub New(poHost As Host, poData As MarketChartData, poMarket As Market, poPreviousTrade As MarketHistoryTrade)
		Me.Host = poHost
		Me.Market = poMarket
		Me._DueToSpread = poData.DueToSpread
		Me._AtBidOrOffer = poData.AtBidOrOffer
		Me._Time = poData.Time
		Me._TotalTradedVolume = poData.TotalTradedVolume
		If (poData.DueToSpread) Then
			Me.LastTradeSpdPrice = poData.TradePrice
			Me.LastTradeSpdVolume = poData.TradeVolume
			' Totals accumulate only while the price repeats. If the previous Spd price was 100
			' with a total of 50, an entry at 100 with volume 20 gives 70, while an entry at 101
			' gives 20.
			If (poPreviousTrade IsNot Nothing) AndAlso (poPreviousTrade.LastTradeSpdPrice.Equals(poData.TradePrice)) Then
				Me._LastTradeSpdTotalVolume = poPreviousTrade.LastTradeSpdTotalVolume + poData.TradeVolume
			Else
				Me._LastTradeSpdTotalVolume = poData.TradeVolume
			End If

			' A spread entry leaves the ordinary last trade unchanged, so it is carried over from
			' the previous item. With no usable previous item, only the total takes this entry's
			' volume, and the price and volume stay empty.
			If (poPreviousTrade IsNot Nothing) AndAlso (poPreviousTrade.LastTradeVolume > 0) Then
				Me.LastTradePrice = poPreviousTrade.LastTradePrice
				Me.LastTradeVolume = poPreviousTrade.LastTradeVolume
				Me.LastTradeTotalVolume = poPreviousTrade.LastTradeTotalVolume
			Else
				Me.LastTradeTotalVolume = poData.TradeVolume
			End If
		Else
			' An ordinary trade updates both views, and each total is compared against its own
			' previous price.
			Me.LastTradePrice = poData.TradePrice
			Me.LastTradeVolume = poData.TradeVolume
			Me.LastTradeSpdPrice = poData.TradePrice
			Me.LastTradeSpdVolume = poData.TradeVolume
			If (poPreviousTrade IsNot Nothing) AndAlso (poPreviousTrade.LastTradeSpdPrice.Equals(poData.TradePrice)) Then
				Me._LastTradeSpdTotalVolume = poPreviousTrade.LastTradeSpdTotalVolume + poData.TradeVolume
			Else
				Me._LastTradeSpdTotalVolume = poData.TradeVolume
			End If
			If (poPreviousTrade IsNot Nothing) AndAlso (poPreviousTrade.LastTradePrice.Equals(poData.TradePrice)) Then
				Me.LastTradeTotalVolume = poPreviousTrade.LastTradeTotalVolume + poData.TradeVolume
			Else
				Me.LastTradeTotalVolume = poData.TradeVolume
			End If
		End If
	End Sub

	Private moLastTrade As PriceVolume
	''' <summary>
	''' Built once on first read and then cached. The fields it reads are ReadOnly, so the cached
	''' value stays valid. The check uses the total volume rather than LastTradeVolume.
	''' </summary>
	Public ReadOnly Property LastTrade As PriceVolume
		Get
			If (Me.moLastTrade Is Nothing) Then
				If (Me.LastTradeTotalVolume > 0) Then
					Me.moLastTrade = New PriceVolume(Me.Market, Me.LastTradePrice, Me.LastTradeVolume, 0, False)
				Else
					Me.moLastTrade = New PriceVolume
				End If
			End If
			Return Me.moLastTrade
		End Get
	End Property

	Private moLastTradeSpd As PriceVolume
	Public ReadOnly Property LastTradeSpd As PriceVolume
		Get
			If (Me.moLastTradeSpd Is Nothing) Then
				' The check uses the single-entry volume, so a zero volume yields a default
				' PriceVolume even when a total exists.
				If (Me.LastTradeSpdVolume > 0) Then
					Me.moLastTradeSpd = New PriceVolume(Me.Market, Me.LastTradeSpdPrice, Me.LastTradeSpdVolume, 0, False)
				Else
					Me.moLastTradeSpd = New PriceVolume
				End If
			End If
			Return Me.moLastTradeSpd
		End Get
	End Property

	''' <summary>
	''' Settings are read on each call, so changing them alters the result without rebuilding the
	''' item. LastTradeTotalVolume picks the running total over the single entry's volume, and
	''' LastTradeSpd picks the spread-inclusive view.
	''' </summary>
	Public ReadOnly Property DisplayLastTradeVolume As Integer
		Get
			If (Me.Host.Settings.LastTradeTotalVolume) Then
				If (Me.Host.Settings.LastTradeSpd) Then
					Return Me.LastTradeSpdTotalVolume
				Else
					Return Me.LastTradeTotalVolume
				End If
			Else
				If (Me.Host.Settings.LastTradeSpd) Then
					Return Me.LastTradeSpd.Volume
				Else
					Return Me.LastTrade.Volume
				End If
			End If
		End Get
	End Property

	Public ReadOnly Property DisplayLastTradeTotalVolume As Integer
		Get
			If (Me.Host.Settings.LastTradeSpd) Then
				Return Me.LastTradeSpdTotalVolume
			Else
				Return Me.LastTradeTotalVolume
			End If
		End Get
	End Property

	Public ReadOnly Property DisplayLastTradeTradeVolume As Integer
		Get
			If (Me.Host.Settings.LastTradeSpd) Then
				Return Me.LastTradeSpd.Volume
			Else
				Return Me.LastTrade.Volume
			End If
		End Get
	End Property

	Public ReadOnly Property DisplayLastTradePriceString As String
		Get
			' Formats for this market whichever price DisplayLastTradePrice picks.
			Return Price.ToDisplay(Me.Market, Me.DisplayLastTradePrice)
		End Get
	End Property

	Public ReadOnly Property DisplayLastTradePrice As Price?
		Get
			If (Me.Host.Settings.LastTradeSpd) Then
				Return Me.LastTradeSpd.Price
			Else
				Return Me.LastTrade.Price
			End If
		End Get
	End Property

End Class
