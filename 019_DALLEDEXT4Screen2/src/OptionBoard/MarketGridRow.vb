' Wraps one Market as a grid row. ToArray flattens it into a positional object array of display
' values taken from the market's depth, trade, settlement and high/low snapshots. UniqueID exposes
' the market ID, and Market returns the wrapped instance.
Imports DALLEDEX.APIPlus


Namespace OptionBoard
Public Class MarketGridRow
	Implements IOptionGridRow


	Private moMarket As Market
	Public Sub New(ByVal market As Market)
		moMarket = market

	End Sub
	''' <summary>
	''' Element 0 is UniqueID and element 1 is the row itself; after those, readers depend on each
	''' value's position. Days remaining is LastTradingDate minus the contract trade date, so a last
	''' trading day of the 10th against a trade date of the 3rd gives 7.
	''' </summary>
	Public Function ToArray() As Object() Implements IOptionGridRow.ToArray
		If Not moMarket Is Nothing Then
			Dim oDepth As MarketDepth = Market.GetDepth
			Dim oTrade As MarketTrade = Market.GetTrade
			Dim oSett As MarketSettlement = Market.GetSettlement
			Dim oHighLow As MarketHighLow = Market.GetHighLow
			Dim dtDate As Date = moMarket.Contract.GetTradeDate

			Return New Object() {UniqueID, _
				Me, _
				moMarket.StrikePriceValue, _
				moMarket.Display.Currency, _
				moMarket.ExpiryDate, _
				oHighLow.DisplayOpen, _
				oHighLow.DisplayHigh, _
				oHighLow.DisplayLow, _
				oHighLow.DisplayRange, _
				Price.ToDisplay(moMarket, oDepth.DisplayBestBid.Price), _
				oDepth.DisplayBestBid.Volume.ToString, _
				Price.ToDisplay(moMarket, oDepth.DisplayBestOffer.Price), _
				oDepth.DisplayBestOffer.Volume.ToString, _
				oTrade.DisplayLastTradePriceString, _
				oTrade.TotalTradedVolume, _
				oTrade.DisplayNetChange, _
				oTrade.DisplayLastTradeVolume, _
				oDepth.Mode, _
				Price.ToDisplay(moMarket, oSett.DisplaySettlement), _
				moMarket.LastTradingDate, _
				oSett.DisplayOpenInterest, _
				oSett.DisplayClearedVolume, _
				oTrade.DisplayNetChangePercent, _
				moMarket.LastTradingDate.Subtract(dtDate).Days, _
				moMarket.StrategyType, _
				moMarket.MarketRef}

		Else
			' With no market the row yields an empty array rather than Nothing.
			Return New Object() {}
		End If
	End Function

	Public ReadOnly Property UniqueID() As String Implements IOptionGridRow.UniqueID
		Get
			' With no market the ID is an empty string.
			If moMarket Is Nothing Then Return ""
			Return moMarket.MarketID
		End Get
	End Property

	Public ReadOnly Property Market() As Market Implements IOptionGridRow.Market
		Get
			Return moMarket
		End Get
	End Property
End Class
End Namespace
