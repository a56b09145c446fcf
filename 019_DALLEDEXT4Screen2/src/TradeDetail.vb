''' <summary>
''' Grid row for one trade, or for several trades merged into one row. It stores the trade's fields
''' and preformatted date and time strings, and shows ten columns through the indexer. TryAdd merges
''' another trade with the same side, price and market into this row. It widens the min/max time
''' ranges, rebuilds the display strings as ranges and adds the volumes together. UpdateData copies
''' this row's trade fields onto another TradeDetail.
''' </summary>
Public Class TradeDetail
	Implements DALLEDEX.T4Grid.IGridDataObject

	Private msDateDisplay As String = ""
	Private msTimeDisplay As String = ""
	Private msExchangeTimeDisplay As String = ""

	Private mdMinTime As DateTime
	Private mdMaxTime As DateTime
	Private mdMinExchangeTime As DateTime
	Private mdMaxExchangeTime As DateTime

	Sub New(time As DateTime, exchangetime As DateTime, market As String, buysell As String, volume As Integer, price As String, exchangetradeid As String, contratrader As String, contrabroker As String)
		Me.Time = time
		Me.ExchangeTime = exchangetime

		' The min and max both start at the trade's own time, so TryAdd can widen them.
		Me.mdMinTime = time
		Me.mdMaxTime = time

		Me.mdMinExchangeTime = exchangetime
		Me.mdMaxExchangeTime = exchangetime

		Me.Market = market
		Me.BuySell = buysell
		Me.Volume = volume
		Me.Price = price
		Me.ExchangeTradeID = exchangetradeid
		Me.ContraTrader = contratrader
		Me.ContraBroker = contrabroker

		' The display strings are only built here and in TryAdd, so setting Time or ExchangeTime
		' afterwards does not change them.
		Me.msDateDisplay = String.Format("{0:d MMM yyyy}", Me.Time)
		Me.msTimeDisplay = String.Format("{0:h:mm:ss.fff tt}", Me.Time)
		Me.msExchangeTimeDisplay = String.Format("{0:h:mm:ss.fff tt}", Me.ExchangeTime)
	End Sub

	Public Function TryAdd(detail As TradeDetail) As Boolean
		Dim bRet As Boolean = False

		' Side, price and market are compared as strings. A null or non-matching detail returns
		' False and leaves this row unchanged.
		If (Not detail Is Nothing AndAlso (detail.BuySell.Equals(Me.BuySell) AndAlso ((detail.Price).Equals(Me.Price)) AndAlso (detail.Market).Equals(Me.Market))) Then
			Me.mdMinTime = New DateTime(Math.Min(Me.mdMinTime.Ticks, detail.Time.Ticks))
			Me.mdMaxTime = New DateTime(Math.Max(Me.mdMaxTime.Ticks, detail.Time.Ticks))
			Me.mdMinExchangeTime = New DateTime(Math.Min(Me.mdMinExchangeTime.Ticks, detail.ExchangeTime.Ticks))
			Me.mdMaxExchangeTime = New DateTime(Math.Max(Me.mdMaxExchangeTime.Ticks, detail.ExchangeTime.Ticks))

			Me.msDateDisplay = String.Format("{0:d MMM yyyy} - {1:d MMM yyyy}", Me.mdMinTime, Me.mdMaxTime)
			' Merging trades at 9:00 and 9:05 makes the time column read "9:00:00.000 AM -
			' 9:05:00.000 AM".
			Me.msTimeDisplay = String.Format("{0:h:mm:ss.fff tt} - {1:h:mm:ss.fff tt}", Me.mdMinTime, Me.mdMaxTime)
			Me.msExchangeTimeDisplay = String.Format("{0:h:mm:ss.fff tt} - {1:h:mm:ss.fff tt}", Me.mdMinExchangeTime, Me.mdMaxExchangeTime)

			' Volumes add up, so merging 5 with 3 gives 8.
			Me.Volume = Me.Volume + detail.Volume

			bRet = True
		End If

		Return bRet
	End Function

	Public Property [Date] As DateTime

	Public Property Time As DateTime

	Public Property ExchangeTime As DateTime

	Public Property Market As String

	Public Property BuySell As String

	Public Property Volume As Integer

	Public Property Price As String

	Public Property ExchangeTradeID As String

	Public Property ContraTrader As String

	Public Property ContraBroker As String

	''' <summary>
	''' Indexes 0 to 9 give the columns, and any other index gives Nothing. The setter ignores the
	''' value.
	''' </summary>
	Default Public Property Item(ByVal idx As Integer) As Object Implements T4Grid.IGridDataObject.Item
		Get
			Select Case idx
				Case 0 : Return msDateDisplay
				Case 1 : Return msTimeDisplay
				Case 2 : Return msExchangeTimeDisplay
				Case 3 : Return Me.Market
				Case 4 : Return Me.BuySell
				Case 5 : Return Me.Volume
				Case 6 : Return Me.Price
				Case 7 : Return Me.ExchangeTradeID
				Case 8 : Return Me.ContraTrader
				Case 9 : Return Me.ContraBroker
				Case Else : Return Nothing
			End Select
		End Get
		Set(ByVal value As Object)

		End Set
	End Property

	Public ReadOnly Property FieldCount As Integer Implements T4Grid.IGridDataObject.FieldCount
		Get
			Return 10
		End Get
	End Property

	''' <summary>
	''' Only the properties are copied. The target keeps its own display strings and min/max times.
	''' </summary>
	Public Sub UpdateData(dataobject As T4Grid.IGridDataObject) Implements T4Grid.IGridDataObject.UpdateData
		If (TypeOf dataobject Is TradeDetail) Then
			With CType(dataobject, TradeDetail)
				.Time = Me.Time
				.ExchangeTime = Me.ExchangeTime
				.Market = Me.Market
				.BuySell = Me.BuySell
				.Volume = Me.Volume
				.Price = Me.Price
				.ExchangeTradeID = Me.ExchangeTradeID
				.ContraTrader = Me.ContraTrader
				.ContraBroker = Me.ContraBroker
			End With
		End If
	End Sub

End Class
