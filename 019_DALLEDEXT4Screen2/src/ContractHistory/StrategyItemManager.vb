' Turns historical trades into option strategy items and reports each one once it has loaded,
' while keeping the underlying's outright futures markets subscribed. Init hooks the contract's
' series-change and skew events. It also prepares a market-list subscription over the underlying's
' outright markets, which is filled and started once that list is complete. CreateStrategy stores
' the trade under the strategy's ID and starts loading the strategy. The Loaded callback looks the
' trade up, raises StrategyItemCalculation, drops the entry and disposes the strategy item.
' Dispose unhooks the contract events, ends the subscription and clears any pending trades.
Imports DALLEDEX.APIPlus

Namespace ContractHistory
  Public Class StrategyItemManager : Implements IDisposable
    ''' <summary>
    ''' Pending trades keyed by StrategyID. An entry lives from CreateStrategy until that strategy's
    ''' Loaded event. A second trade for the same strategy ID overwrites the earlier entry.
    ''' </summary>
    Dim moStrategyTradeDict As New Dictionary(Of String, APIPlus.MarketHistoryTrade)
    Dim moUnderlyingContract As APIPlus.Contract
    Dim moContract As APIPlus.Contract
    Dim WithEvents moUnderlyingFuturesList As APIPlus.MarketList
    Dim WithEvents moMarketListSubscription As APIPlus.MarketListSubscription

    Private mbIsDisposed As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Raised once per loaded strategy, together with the trade that created it. The strategy item
    ''' is disposed as soon as the event returns, so handlers should copy what they need rather than
    ''' keep the item.
    ''' </summary>
    Friend Event StrategyItemCalculation(trade As APIPlus.MarketHistoryTrade, strategyitem As OptionStrategies.StrategyItem)
    Public Sub Init(poContract As APIPlus.Contract)
      If poContract IsNot Nothing Then
        ' Removing before adding stops the handlers from being attached twice when Init is called
        ' again with the same contract. RemoveHandler on a handler that isn't attached does
        ' nothing.
        RemoveHandler poContract.ContractSeriesChanged, AddressOf ContractSeriesChangedHandler
        RemoveHandler poContract.ContractSkewSubscriptionNeeded, AddressOf ContractSkewSubscriptionNeeded
      End If
      If poContract IsNot Nothing Then
        AddHandler poContract.ContractSeriesChanged, AddressOf ContractSeriesChangedHandler
        AddHandler poContract.ContractSkewSubscriptionNeeded, AddressOf ContractSkewSubscriptionNeeded
        moContract = poContract
        ' Auto trade series need skew data, so the subscription starts now instead of waiting for
        ' a series-change event.
        If poContract.TradeSeries.IsAuto Then
          poContract.SubscribeSkew()
        End If
      End If

      ' A Nothing contract leaves the underlying as Nothing, so no market subscription is created.
      moUnderlyingContract = If(poContract IsNot Nothing, poContract.Underlying, Nothing)

      If moUnderlyingContract IsNot Nothing Then
        Me.moUnderlyingFuturesList = moUnderlyingContract.OutrightMarkets
        moMarketListSubscription = New APIPlus.MarketListSubscription
        ' If the outright list is already complete, the subscription is set up at once. Otherwise
        ' moUnderlyingFuturesList_MarketListComplete sets it up when the list finishes.
        If moUnderlyingFuturesList.Complete = True Then
          UnderlyingFuturesListComplete()
        End If
      End If

    End Sub

    ''' <summary>
    ''' Replies to the contract's query about skew. It sets subscribe to True for auto series and
    ''' otherwise leaves the caller's value as it was.
    ''' </summary>
    Private Sub ContractSkewSubscriptionNeeded(contract As Contract, ByRef subscribe As Boolean)
      If contract.TradeSeries.IsAuto Then
        subscribe = True
      End If
    End Sub
    Private Sub ContractSeriesChangedHandler(contract As APIPlus.Contract, e As APIPlus.ContractSeriesChangedEventArgs)
      ' Skew is only subscribed for an auto series when the change does not come from a profile.
      If e.NewSeries.IsAuto AndAlso e.ProfileUse = ProfileUseType.NotProfile Then
        contract.SubscribeSkew()
      End If
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
      Try
        ' The flag is set first, so a second Dispose call does nothing. Exceptions during cleanup
        ' are traced and swallowed.
        If Not Me.mbIsDisposed Then
          Me.mbIsDisposed = True
          If moContract IsNot Nothing Then
            RemoveHandler moContract.ContractSeriesChanged, AddressOf ContractSeriesChangedHandler
            RemoveHandler moContract.ContractSkewSubscriptionNeeded, AddressOf ContractSkewSubscriptionNeeded
            moContract = Nothing
          End If
          ' The subscription is unsubscribed before it is disposed.
          If moMarketListSubscription IsNot Nothing Then
            moMarketListSubscription.UnSubscribe()
            moMarketListSubscription.Dispose()
            moMarketListSubscription = Nothing
          End If
          If moStrategyTradeDict IsNot Nothing Then
            moStrategyTradeDict.Clear()
            moStrategyTradeDict = Nothing
          End If
          If Me.moMarketListSubscription IsNot Nothing Then
            Me.moMarketListSubscription.Dispose()
          End If
        End If
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' Builds a snapshot of the outright markets keyed by MarketID, skipping Nothing entries. A
    ''' duplicate MarketID makes Add throw. The catch then returns whatever was collected up to that
    ''' point.
    ''' </summary>
    Private Function GetUnderlyingFuturesMarkets() As Dictionary(Of String, Market)
      Dim marketDict As New Dictionary(Of String, Market)
      Try
        Using enumerator As IEnumerator(Of Market) = moUnderlyingFuturesList.GetEnumerator
          Dim market As Market
          While enumerator.MoveNext
            market = enumerator.Current
            If Not market Is Nothing Then
              marketDict.Add(market.MarketID, market)
            End If
          End While
        End Using
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
      Return marketDict
    End Function
    Private Sub moUnderlyingFuturesList_MarketListComplete(ByVal poMarketList As APIPlus.MarketList) Handles moUnderlyingFuturesList.MarketListComplete
      UnderlyingFuturesListComplete()

    End Sub
    Private Sub UnderlyingFuturesListComplete()
      Try
        If moMarketListSubscription IsNot Nothing Then
          ' The range is set before Subscribe, so the subscription covers the markets in the list
          ' at this moment. Only the best depth level is requested.
          moMarketListSubscription.SetRange(GetUnderlyingFuturesMarkets)
          moMarketListSubscription.Subscribe(DepthBuffer.SlowSmart, DepthLevels.BestOnly)
        End If
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try

    End Sub
    Public Sub CreateStrategy(ByVal poTrade As MarketHistoryTrade)
      Try
        ' A Nothing trade is ignored.
        If poTrade IsNot Nothing Then
          Dim strategy As OptionStrategies.StrategyItem = OptionStrategies.StrategyItem.FromMarket(poTrade.Market)
          ' The trade is stored before the Loaded handler is attached and Init starts, so the
          ' entry already exists whenever Loaded fires.
          moStrategyTradeDict(strategy.StrategyID) = poTrade
          AddHandler strategy.Loaded, AddressOf StrategyItem_Loaded
          strategy.Init(Nothing, True)

        End If
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
    End Sub
    Private Sub StrategyItem_Loaded(sender As Object, e As EventArgs)
      Dim strat As OptionStrategies.StrategyItem = TryCast(sender, OptionStrategies.StrategyItem)
      If strat IsNot Nothing Then
        Me.StrategyItemCalculationComplete(strat)
      End If
    End Sub
    Private Sub StrategyItemCalculationComplete(ByVal oStrategyItem As OptionStrategies.StrategyItem)
      ' The handler is detached first, so a later Loaded from the same item cannot run this again.
      RemoveHandler oStrategyItem.Loaded, AddressOf StrategyItem_Loaded
      Try
        'send this event to anyone who's ready to listen, then dispose of the strategy item.
        Dim trade As MarketHistoryTrade = Nothing
        ' If the ID is not found, the miss is traced and the item is still disposed below.
        If moStrategyTradeDict.TryGetValue(oStrategyItem.StrategyID, trade) Then
          RaiseEvent StrategyItemCalculation(trade, oStrategyItem)
          moStrategyTradeDict.Remove(oStrategyItem.StrategyID)
        Else
          ErrorTrace("StrategyItemManager::StrategyItemManager : StrategyID not found in trade info dictionary")
        End If
        oStrategyItem.Dispose()

      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
    End Sub
  End Class

End Namespace
