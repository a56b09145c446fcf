Imports DALLEDEX.APIPlus

Namespace FastBoard.Snapshot
''' <summary>
''' Collects contract data on one queue thread and raises batches of changed rows. moContracts and
''' moSnapshotRowData are only changed from OnSnapshotQueue; the event handlers only enqueue.
''' </summary>
Friend Class SnapshotManager
	Implements IDisposable

#Region "Private Classes"

	''' <summary>
	''' This is an empty marker message. The queue timer posts it, and OnSnapshotQueue recognises it
	''' by type to run OnSnapshotTimer.
	''' </summary>
	Private Class SnapshotTimer

	End Class

	Private Class SnapshotAddContract
		Public ReadOnly Contract As Contract
		Public Sub New(ByVal poContract As Contract)
			Contract = poContract
		End Sub
	End Class

	Private Class SnapshotRemoveContract
		Public ReadOnly Contract As Contract
		Public Sub New(ByVal poContract As Contract)
			Contract = poContract
		End Sub
	End Class

	''' <summary>
	''' This is the marker message Dispose posts. OnSnapshotQueue removes every contract it holds
	''' then, after the adds queued before it.
	''' </summary>
	Private Class SnapshotRemoveAllContracts

	End Class

	Private Class SnapshotRFQ
		Public ReadOnly Market As Market
		Public ReadOnly RFQTime As Date
		Public Sub New(ByVal poMarket As Market, ByVal pdTime As Date)
			Market = poMarket
			RFQTime = pdTime
		End Sub
	End Class

#End Region

#Region "Private Constants"

#End Region

#Region "Private Variables"

	Private ReadOnly moContracts As New List(Of Contract)
	Private ReadOnly moSnapshotRowData As New Dictionary(Of String, SnapshotRowData)
	Private ReadOnly moSnapshotQueue As EventQueueLockFreeThread(Of Object)
	Private ReadOnly moCalculationTimer As New DALLEDEX.T4Screen2.OptionSheet.CalculationTimer(-1)
	' Each contract's underlying futures books and volatility skew, which its rows' theos are priced from (as the option history holds them).
	Private ReadOnly moUnderlyings As New Dictionary(Of Contract, ContractHistory.StrategySnapshotItemManager)

	''' <summary>
	''' Flag that we've been disposed
	''' </summary>
	Private mbDisposed As Boolean

#End Region

#Region "Properties"

#End Region

#Region "Delegates"
	''' <summary>
	''' Callback for receiving data from the snapshot manager
	''' </summary>
	Public Delegate Sub DataUpdateEventHandler(ByVal poData As List(Of SnapshotRowData))

	''' <summary>
	''' Callback for receiving data from the snapshotmanager regarding it's removal
	''' </summary>
	Public Delegate Sub DataRemovedEventHandler(ByVal poData As List(Of SnapshotRowData))
#End Region

#Region "Public Events"

	''' <summary>
	''' Notify caller that there was a DataItem update event
	''' </summary>
	Public Event DataUpdate As DataUpdateEventHandler

	''' <summary>
	''' Notify caller that data has been removed
	''' </summary>
	Public Event DataRemoved As DataRemovedEventHandler

#End Region

#Region "Constructor"

	Public Sub New()
		moSnapshotQueue = New EventQueueLockFreeThread(Of Object)("SnapshotManager", AddressOf OnSnapshotQueue)
		' The marker is posted every 500 ms, after a first delay of 500 ms.
		moSnapshotQueue.StartTimer(500, 500, New SnapshotTimer())

		If GlobalCore IsNot Nothing Then
			AddHandler GlobalCore.Host.MarketData.MarketRFQ, AddressOf MarketData_MarketRFQ
		End If
	End Sub

#End Region

#Region "Dispose"

	''' <summary>
	''' Override from Controls
	''' </summary>
	''' <param name="disposing"></param>
	''' <remarks></remarks>
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		'
		' Prevent multipul disposals
		'		
		If mbDisposed = True Then
			Exit Sub
		End If
		If disposing = True Then
			'
			' Sort out managed resources
			'
			Try
				RemoveHandler GlobalCore.Host.MarketData.MarketRFQ, AddressOf MarketData_MarketRFQ

				' The timer is stopped first so no more roll-ups are queued during shutdown.
				moSnapshotQueue.StopTimer()

				' The removal is queued rather than run here, so the contracts, those still queued to
				' be added too, are read, detached and unsubscribed on the queue thread. mbDisposed is
				' still False while JoinAndDispose runs, so this message is not skipped.
				moSnapshotQueue.Enqueue(New SnapshotRemoveAllContracts())

				Call moSnapshotQueue.JoinAndDispose()

				Call moCalculationTimer.Dispose()

			Catch ex As Exception
				Tracing.ErrorTrace("SnapshotManager::Dispose Error: {0}", ex.ToString)
			End Try
		End If
		'
		' Sort out unmanaged resources
		'
		mbDisposed = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Call Dispose(True)
		GC.SuppressFinalize(Me)

	End Sub

#End Region

#Region "Public Methods"

	''' <summary>
	''' Sub to handle adding a new or existing contract to the data component
	''' </summary>
	Public Sub AddContract(ByVal poContract As Contract)
		If mbDisposed Then
			Return
		End If

		moSnapshotQueue.Enqueue(New SnapshotAddContract(poContract))
	End Sub

	''' <summary>
	''' Sub to handle removing an existing contract from the data component
	''' </summary>
	Public Sub RemoveContract(ByVal poContract As Contract)
		If mbDisposed Then
			Return
		End If

		moSnapshotQueue.Enqueue(New SnapshotRemoveContract(poContract))
	End Sub

#End Region

#Region "Protected Methods"

#End Region

#Region "Private Methods"

	''' <summary>
	''' Handle queued commands
	''' </summary>
	''' <param name="poMsgs"></param>
	''' <remarks></remarks>
	Private Sub OnSnapshotQueue(ByVal poMsgs As IEnumerable(Of Object))
		Try
			' Rows are keyed by MarketID, so a market touched several times in one batch is raised
			' only once.
			Dim loTimer As New PerformanceTimer(True)

			Dim loChangedRows As New Dictionary(Of String, SnapshotRowData)

			For Each loMsg In poMsgs
				If mbDisposed Then
					' Once disposed, the rest of the batch is dropped.
					Exit For
				End If

				If TypeOf loMsg Is SnapshotTimer Then
					OnSnapshotTimer(loChangedRows)


				ElseIf TypeOf loMsg Is ContractQuoteData Then
					ProcessQuoteSnapshot(loMsg, loChangedRows)


				ElseIf TypeOf loMsg Is ContractTradeData Then
					ProcessTradeSnapshot(loMsg, loChangedRows)


				ElseIf TypeOf loMsg Is ContractSnapshotData Then
					ProcessContractSnapshot(loMsg, loChangedRows)

				ElseIf TypeOf loMsg Is SnapshotAddContract Then
					ProcessAddContract(loMsg)

				ElseIf TypeOf loMsg Is SnapshotRemoveContract Then
					ProcessRemoveContract(loMsg, loChangedRows)

				ElseIf TypeOf loMsg Is SnapshotRemoveAllContracts Then
					For Each loContract As Contract In moContracts.ToList()
						ProcessRemoveContract(New SnapshotRemoveContract(loContract), loChangedRows)
					Next

				ElseIf TypeOf loMsg Is SnapshotRFQ Then
					ProcessRFQ(loMsg, loChangedRows)


				End If



			Next

			If loChangedRows.Count > 0 Then
				' A fresh list is passed so listeners never share the internal dictionary.
				RaiseEvent DataUpdate(New List(Of SnapshotRowData)(loChangedRows.Values))
			End If

			Dim ldDuration As Decimal = loTimer.StopMilliseconds()

			' Log levels by batch time: over 1000 ms is an error, over 100 ms a warning, over 20
			' ms info.
			If ldDuration > 1000 Then
				Tracing.ErrorTrace("SnapshotManager::OnSnapshotQueue Duration: {0:#,##0}ms, {1} rows updated", ldDuration, loChangedRows.Count)
			ElseIf ldDuration > 100 Then
				Tracing.WarnTrace("SnapshotManager::OnSnapshotQueue Duration: {0:#,##0}ms, {1} rows updated", ldDuration, loChangedRows.Count)
			ElseIf ldDuration > 20 Then
				Tracing.InfoTrace("SnapshotManager::OnSnapshotQueue Duration: {0:#,##0}ms, {1} rows updated", ldDuration, loChangedRows.Count)
			Else
				Tracing.Trace("SnapshotManager::OnSnapshotQueue Duration: {0:#,##0}ms, {1} rows updated", ldDuration, loChangedRows.Count)
			End If

		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub

	Private Sub ProcessContractSnapshot(ByVal poData As ContractSnapshotData, ByVal poChangedRows As Dictionary(Of String, SnapshotRowData))
		Try
			' Data already queued for a contract that has since been removed is ignored here, and
			' the same check is made in the other Process methods.
			If moContracts.Contains(poData.Contract) = False Then
				Exit Sub
			End If

			For Each loMarket As Market In poData
				Dim loRowData As SnapshotRowData = Nothing

				If moSnapshotRowData.TryGetValue(loMarket.MarketID, loRowData) = False Then
					'
					' New Market, so we need to check if it's valid, and holds an appropriate value for us
					'
					Dim loM As Market = GlobalCore.Host.MarketData.Markets(loMarket.MarketID)
					' A market not yet known to MarketData gets no row; it is logged and skipped.
					If loM Is Nothing Then
						Tracing.ErrorTrace("SnapshotManager::ProcessContractSnapshot [{0}] Market [{1}] not loaded!", poData.Contract.Display.Description(True), loMarket.MarketID)
					Else
						loRowData = New SnapshotRowData(loM, moCalculationTimer)
						moSnapshotRowData(loRowData.MarketID) = loRowData
					End If
				End If

				If loRowData Is Nothing = False Then
					loRowData.UpdateMarketItem(loMarket, False)

					poChangedRows(loRowData.MarketID) = loRowData
				End If
			Next

		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub

	Private Sub ProcessQuoteSnapshot(ByVal poData As ContractQuoteData, ByVal poChangedRows As Dictionary(Of String, SnapshotRowData))
		Try
			If moContracts.Contains(poData.Contract) = False Then
				Exit Sub
			End If

			For Each loQuote As Market In poData.Quotes
				Dim loRowData As SnapshotRowData = Nothing

				If moSnapshotRowData.TryGetValue(loQuote.MarketID, loRowData) = False Then
					'
					' New Market, so we need to check if it's valid, and holds an appropriate value for us
					'
					loRowData = New SnapshotRowData(loQuote, moCalculationTimer)
					moSnapshotRowData(loRowData.MarketID) = loRowData
				End If

				If loRowData Is Nothing = False Then
					loRowData.UpdateMarketQuote(loQuote, False)
				End If

				poChangedRows(loRowData.MarketID) = loRowData
			Next

		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub

	Private Sub ProcessTradeSnapshot(ByVal poData As ContractTradeData, ByVal poChangedRows As Dictionary(Of String, SnapshotRowData))
		Try
			If moContracts.Contains(poData.Contract) = False Then
				Exit Sub
			End If

			For Each loTrade As MarketTrade In poData.Trades
				Dim lblnOK As Boolean = True

				' When LastTradeSpd is off, trades caused by spreads do not create or update rows.
				If GlobalCore.Host.Settings.LastTradeSpd = False Then
					lblnOK = Not loTrade.DueToSpread
				End If

				If lblnOK Then
					Dim loRowData As SnapshotRowData = Nothing

					If moSnapshotRowData.TryGetValue(loTrade.Market.MarketID, loRowData) = False Then
						'
						' New Market, so we need to check if it's valid, and holds an appropriate value for us
						'
						loRowData = New SnapshotRowData(loTrade.Market, moCalculationTimer)
						moSnapshotRowData(loRowData.MarketID) = loRowData
					End If

					If loRowData Is Nothing = False Then
						loRowData.UpdateMarketTrade(loTrade, False)
					End If

					poChangedRows(loRowData.MarketID) = loRowData
				End If
			Next

		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub

	Private Sub ProcessRFQ(ByVal poData As SnapshotRFQ, ByVal poChangedRows As Dictionary(Of String, SnapshotRowData))
		Try
			If moContracts.Contains(poData.Market.Contract) = False Then
				Exit Sub
			End If

			Dim loRowData As SnapshotRowData = Nothing

			If moSnapshotRowData.TryGetValue(poData.Market.MarketID, loRowData) = False Then
				'
				' New Market, so we need to check if it's valid, and holds an appropriate value for us
				'
				loRowData = New SnapshotRowData(poData.Market, moCalculationTimer)
				moSnapshotRowData(loRowData.MarketID) = loRowData
			End If

			If loRowData Is Nothing = False Then
				loRowData.UpdateMarketRFQ(poData.RFQTime)
			End If

			poChangedRows(loRowData.MarketID) = loRowData

		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub

	''' <summary>
	''' Looking for data to roll up and then send to the clients
	''' </summary>
	''' <param name="poChangedRows">Dictionary of changed data row</param>
	''' <remarks>Runs inside a thread</remarks>
	Private Sub OnSnapshotTimer(ByVal poChangedRows As Dictionary(Of String, SnapshotRowData))
		Try
			' The shared calculation timer ticks before the flags are read, so rows it flags are
			' picked up in this same pass.
			moCalculationTimer.InvokeTimer()

			For Each loData In moSnapshotRowData.Values
				If loData.ManualUpdateRequired Then
					' The flag is cleared so each flagged row is sent only once per change.
					loData.ManualUpdateRequired = False
					poChangedRows(loData.MarketID) = loData
				End If
			Next

		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub


	Private Sub ProcessAddContract(ByVal poRC As SnapshotAddContract)
		Try
			' A contract that is added twice keeps one entry and one subscription.
			If moContracts.Contains(poRC.Contract) Then
				Exit Sub
			End If

			moContracts.Add(poRC.Contract)

			If poRC.Contract.Markets.Complete Then
				InitContract(poRC.Contract)
			Else
				' Subscription waits until the market list is complete. The handler is removed
				' again in Contract_MarketListComplete or on removal.
				AddHandler poRC.Contract.Markets.MarketListComplete, AddressOf Contract_MarketListComplete
			End If

		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub

	Private Sub ProcessRemoveContract(ByVal poRC As SnapshotRemoveContract, ByVal poChangedRows As Dictionary(Of String, SnapshotRowData))
		Try
			If moContracts.Contains(poRC.Contract) = False Then
				Exit Sub
			End If

			' The contract is dropped from the list first, so queued data for it is discarded by
			' the Contains checks.
			moContracts.Remove(poRC.Contract)

			RemoveHandler poRC.Contract.ContractSnapshot, AddressOf Contract_ContractSnapshot
			RemoveHandler poRC.Contract.ContractQuote, AddressOf Contract_ContractQuote
			RemoveHandler poRC.Contract.ContractTrade, AddressOf Contract_ContractTrade
			RemoveHandler poRC.Contract.ContractSubscriptionNeeded, AddressOf Contract_ContractSubscriptionNeeded

			' This is removed as well because the contract may have been removed before its market
			' list completed.
			RemoveHandler poRC.Contract.Markets.MarketListComplete, AddressOf Contract_MarketListComplete

			poRC.Contract.Unsubscribe()
			If moUnderlyings.ContainsKey(poRC.Contract) Then moUnderlyings(poRC.Contract).Dispose() : moUnderlyings.Remove(poRC.Contract)

			' Matches are gathered first because the dictionary cannot be changed while it is
			' enumerated.
			Dim loGone As New List(Of SnapshotRowData)

			For Each loData In moSnapshotRowData.Values
				If loData.Market.Contract Is poRC.Contract Then
					loGone.Add(loData)
				End If
			Next

			' They leave this batch's changed rows too, so DataUpdate does not raise them after DataRemoved.
			For Each loData In loGone
				moSnapshotRowData.Remove(loData.MarketID)
				poChangedRows.Remove(loData.MarketID)
			Next
			If loGone.Count > 0 Then
				' Listeners receive the removed rows before they are passed to DelayedDispose.
				RaiseEvent DataRemoved(loGone)
			End If

			For Each loData In loGone
				Call GlobalCore.DelayedDispose(loData)
			Next

		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub

	Private Sub Contract_MarketListComplete(ByVal poMarketList As MarketList)
		Try
			' The handler is detached first so a contract is initialised only once from this
			' event.
			RemoveHandler poMarketList.MarketListComplete, AddressOf Contract_MarketListComplete

			InitContract(poMarketList.GetContract)

		Catch ex As Exception

		End Try
	End Sub

	Private Sub InitContract(ByVal poContract As Contract)
		Try
			AddHandler poContract.ContractSnapshot, AddressOf Contract_ContractSnapshot
			AddHandler poContract.ContractQuote, AddressOf Contract_ContractQuote
			AddHandler poContract.ContractTrade, AddressOf Contract_ContractTrade
			AddHandler poContract.ContractSubscriptionNeeded, AddressOf Contract_ContractSubscriptionNeeded

			' Quotes and trades are both requested, matching Contract_ContractSubscriptionNeeded.
			poContract.Subscribe(True, True)
			moUnderlyings(poContract) = New ContractHistory.StrategySnapshotItemManager
			moUnderlyings(poContract).Init(poContract)

		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub

#End Region

#Region "Methods Handling Other Events"

#End Region

#Region "Methods Handling Contract Event Handlers"

	Private Sub MarketData_MarketRFQ(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal psID As String, ByVal pdTime As Date)
		Try
			' RFQs arrive for every market. Only those for tracked contracts are queued, and only
			' the market and time are kept.
			If moContracts IsNot Nothing AndAlso moContracts.Count > 0 Then
				If moContracts.Contains(poMarket.Contract) Then
					Tracing.Trace("SnapshotManager::MarketData_MarketRFQ: {0}", poMarket.Contract.Display.Description(True))

					moSnapshotQueue.Enqueue(New SnapshotRFQ(poMarket, pdTime))
				End If
			End If

		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub

	''' <summary>
	''' Subscription event handler
	''' </summary>
	''' <param name="poContract">Contract being subscribed</param>
	''' <param name="poData">Data</param>
	''' <remarks></remarks>
	Private Sub Contract_ContractSnapshot(ByVal poContract As Contract, ByVal poData As ContractSnapshotData)
		Try
			Tracing.Trace("SnapshotManager::Contract_ContractSnapshot: {0} - {1}", poContract.Display.Description(True), poData.Count)

			' Only the enqueue happens on the raising thread; the processing runs on the queue
			' thread.
			moSnapshotQueue.Enqueue(poData)

		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub

	''' <summary>
	''' Subscription event handler
	''' </summary>
	''' <param name="poContract">Contract being subscribed</param>
	''' <param name="poData">Data</param>
	''' <remarks></remarks>
	Private Sub Contract_ContractQuote(ByVal poContract As Contract, ByVal poData As ContractQuoteData)
		Try
			Tracing.Trace("SnapshotManager::Contract_ContractQuote: {0} - {1}", poContract.Display.Description(True), poData.Quotes.Count)

			moSnapshotQueue.Enqueue(poData)


		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub

	''' <summary>
	''' Subscription event handler
	''' </summary>
	''' <param name="poContract">Contract being subscribed</param>
	''' <param name="poData">Data</param>
	''' <remarks></remarks>
	Private Sub Contract_ContractTrade(ByVal poContract As Contract, ByVal poData As ContractTradeData)
		Try
			Tracing.Trace("SnapshotManager::Contract_ContractTrade: {0} - {1}", poContract.Display.Description(True), poData.Trades.Count)

			moSnapshotQueue.Enqueue(poData)

		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub

	''' <summary>
	''' Something needs a subscription
	''' </summary>
	''' <param name="poContract"></param>
	''' <param name="pbQuotes"></param>
	''' <param name="pbTrades"></param>
	''' <remarks></remarks>
	Private Sub Contract_ContractSubscriptionNeeded(ByVal poContract As Contract, ByRef pbQuotes As Boolean, ByRef pbTrades As Boolean)
		If moContracts.Contains(poContract) Then
			' The flags are only ever set True, never cleared, so requests from other subscribers
			' are kept.
			pbTrades = True
			pbQuotes = True
		End If
	End Sub

#End Region

End Class
End Namespace
