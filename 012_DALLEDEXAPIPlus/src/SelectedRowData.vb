' Adapts market and contract-expiry objects into read-only grid rows through IGridDataObject. The
' grid reads each column by calling Item with a value from the class's DataIndex enum, and
' FieldCount gives the number of columns. SelectedRowData wraps a MarketSortItem.
' SelectedExpiryRowData builds its display text once in the constructor, and Item only returns the
' cached values.
Imports DALLEDEX.T4Grid

Imports System.Windows.Forms
''' <summary>
''' Pairs a Market with its sort position and copies its MarketID once at construction.
''' </summary>
Friend Class MarketSortItem
	Public ReadOnly SortIndex As Integer
	Public ReadOnly MarketID As String
	Public ReadOnly Market As Market
	Public Sub New(ByVal market As Market, ByVal sortindex As Integer)
		Me.SortIndex = sortindex
		Me.Market = market
		MarketID = market.MarketID
	End Sub
End Class

Friend Class SelectedRowData
	Implements DALLEDEX.T4Grid.IGridDataObject

	Public ReadOnly Market As Market
	Public ReadOnly MarketSort As MarketSortItem

	Public Sub New(ByVal marketsort As MarketSortItem)
		If marketsort IsNot Nothing Then
			Me.MarketSort = marketsort
			Me.Market = marketsort.Market
		End If
	End Sub

	''' <summary>
	''' Columns are looked up by DataIndex position; the setter ignores writes.
	''' </summary>
	Public Property Item(ByVal idx As Integer) As Object Implements DALLEDEX.T4Grid.IGridDataObject.Item
		Get
			Select Case idx
				Case DataIndex.MarketID
					Return Market.MarketID
				Case DataIndex.Market
					Return Market
				Case DataIndex.MarketDescription
					If Market IsNot Nothing Then
						Return Market.Display.Description(True)
					Else
						Return ""
					End If
				Case DataIndex.MarketSort
					Return MarketSort.SortIndex

				Case Else
					Return Nothing
			End Select
		End Get
		Set(ByVal value As Object)

		End Set
	End Property

	Public ReadOnly Property FieldCount() As Integer Implements DALLEDEX.T4Grid.IGridDataObject.FieldCount
		Get
			' Four matches the distinct DataIndex values 0 to 3; SortKey is an alias of
			' MarketSort, not a fifth field.
			Return 4
		End Get
	End Property

	Enum DataIndex
		MarketID
		Market
		MarketDescription
		MarketSort
		SortKey = MarketSort
	End Enum

	Public Sub UpdateData(ByVal dataobject As IGridDataObject) Implements IGridDataObject.UpdateData

	End Sub
End Class

Friend Class SelectedExpiryRowData
	Implements IGridDataObject

	Public ReadOnly ContractExpiry As ContractExpiry
	Public ReadOnly ContractExpirySort As ContractExpirySortItem
	Private mstrContractExpiryDisplay As String = ""
	Public Sub New(ByVal contractexpirysort As ContractExpirySortItem)
		If contractexpirysort IsNot Nothing Then
			Me.ContractExpirySort = contractexpirysort
			Me.ContractExpiry = contractexpirysort.ContractExpiry
			Dim mkt As Market = Me.ContractExpiry.CallOrPutMarket
			If mkt IsNot Nothing Then
				' Calendar days from the contract's trade date to the market's last trading date.
				Dim tx As Double = TIY.GetTimeInDays(mkt.Contract.GetTradeDate(), mkt.LastTradingDate, ExpirationDateType.LastTradingDate, 0.0, DaysToExpiryCalculationType.CalendarDays)
				Dim txstr As String = ""
				' At or below 1e-10 the days stay blank; otherwise ".####" keeps up to four
				' decimals with no leading zero, so 12.5 shows "12.5" and 0.25 shows ".25".
				If tx > 0.0000000001 Then txstr = String.Format("{0:.####}", tx)
				Dim dtestr As String = mkt.Display.LastTradingDate
				' The placeholders put contract description first, then expiry, days and last
				' trading date; without a call or put market the display stays empty.
				mstrContractExpiryDisplay = String.Format("{3} {0} ( {1} days until {2} )", Me.ContractExpiry.ExpiryDateDisplay, txstr, dtestr, Me.ContractExpiry.Contract.Display.Description(True))

			End If
		End If

	End Sub
	Private Function GetDTEDisplayString(ByVal dte As Double) As String
		Dim txstr As String = "0"
		If dte > 0.0000000001 Then txstr = String.Format("{0:.####}", dte)
		Return txstr
	End Function

	Public Property Item(ByVal idx As Integer) As Object Implements DALLEDEX.T4Grid.IGridDataObject.Item
		Get
			Select Case idx
				Case DataIndex.ContractExpiryUniqueID
					Return Me.ContractExpirySort.UniqueKey
				Case DataIndex.ContractExpirySort
					Return Me.ContractExpirySort
				Case DataIndex.ExpiryDate
					Return Me.ContractExpiry.ExpiryDate
				Case DataIndex.ExpiryDisplay
					Return Me.mstrContractExpiryDisplay
				Case Else
					Return Nothing
			End Select
		End Get
		Set(ByVal value As Object)

		End Set
	End Property

	Public ReadOnly Property FieldCount As Integer Implements DALLEDEX.T4Grid.IGridDataObject.FieldCount
		Get
			Return 4
		End Get
	End Property

	Enum DataIndex
		ContractExpiryUniqueID
		ContractExpirySort
		ExpiryDate
		ExpiryDisplay
	End Enum

	Public Sub UpdateData(ByVal dataobject As IGridDataObject) Implements IGridDataObject.UpdateData

	End Sub

End Class
