' Builds and tracks one option strategy leg for a grid row, tying a contract, its market list and
' one chosen market to a StrategyOptionLeg. The leg is created only once the contract's market
' list is complete: either right away in a constructor or later, when MarketListComplete fires. If
' no market was given, one is picked near the money. ChangeLeg swaps in a new leg for another side
' or market, and every creation raises LegChanged. ToArray turns the row into grid cell values,
' while NextMarket, GetMarketsByExpiration and GetMarketsByStrike list sibling markets from the
' same market list and need moMarket to be set.
Imports DALLEDEX



Namespace OptionStrategySolver2

   Public Class StrategyLegGridRow
      Implements IDisposable

      ''' <summary>
      ''' Unique for each row instance; ToArray puts it in cell 0.
      ''' </summary>
      Public ReadOnly ID As System.Guid = System.Guid.NewGuid


      Public Quantity As Integer
      Public DTE As Double
      Public BidEdge As Nullable(Of Double)
      Public OfferEdge As Nullable(Of Double)
      Public NetEdge As Nullable(Of Double)
      Public LastTradePrice As Nullable(Of Price)
      Public LastTradeVolume As Integer
      Public TTV As Integer
      Public LastTradeTime As HighResolutionDateTime

      Private WithEvents moContract As APIPlus.Contract
      ''' <summary>
      ''' Declared WithEvents so that MarketListComplete is handled through the Handles clause on
      ''' moMarkets_MarketListComplete.
      ''' </summary>
      Private WithEvents moMarkets As APIPlus.MarketList
      Private WithEvents moMarket As APIPlus.Market
      ''' <summary>
      ''' Handed to each new leg's Init in CreateLeg.
      ''' </summary>
      Private moCalculationTimer As T4Screen2.OptionSheet.CalculationTimer
      Private moStrategyLeg As OptionStrategies.StrategyLegBase
      Private disposedValue As Boolean


      Protected Overridable Sub Dispose(disposing As Boolean)
         ' Guards against running the cleanup twice when Dispose is called more than once.
         If Not disposedValue Then
            If disposing Then
               If moStrategyLeg IsNot Nothing Then
                  ' The handlers are detached before the leg is disposed, so the old leg holds no
                  ' references back into this row.
                  RemoveHandler moStrategyLeg.Loaded, AddressOf StrategyLeg_Loaded
                  RemoveHandler moStrategyLeg.CalculationComplete, AddressOf StrategyLeg_CalculationComplete
                  moStrategyLeg.Dispose()
               End If
               ' Setting WithEvents fields to Nothing unhooks their Handles-clause handlers, so a
               ' later MarketListComplete no longer reaches a disposed row.
               moMarket = Nothing
               moMarkets = Nothing
               moContract = Nothing
            End If

            ' Cleared on both the disposing and the non-disposing path.
            moCalculationTimer = Nothing
            disposedValue = True
         End If
      End Sub

      Public Sub Dispose() Implements IDisposable.Dispose
         ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
         Dispose(disposing:=True)
         GC.SuppressFinalize(Me)
      End Sub


      ''' <summary>
      ''' Nothing until the market list is complete. ChangeLeg replaces it with a new object, so a
      ''' reference kept by a caller can point to a disposed leg.
      ''' </summary>
      Public ReadOnly Property Leg As T4Screen2.OptionStrategies.StrategyLegBase
         Get
            Return moStrategyLeg
         End Get
      End Property


      Public Sub New(oContract As APIPlus.Contract, oCalculationTimer As T4Screen2.OptionSheet.CalculationTimer)
         moContract = oContract
         moMarkets = moContract.Markets
         moCalculationTimer = oCalculationTimer
         ' When the list is already loaded, the handler runs here and the leg is built before the
         ' constructor returns. Otherwise it waits for MarketListComplete. A LegChanged raised
         ' during construction reaches no handler, because nothing can subscribe before New
         ' returns.
         If moMarkets.Complete Then moMarkets_MarketListComplete(moMarkets)
      End Sub


      Public Sub New(oMarket As APIPlus.Market, oCalculationTimer As T4Screen2.OptionSheet.CalculationTimer)
         moMarket = oMarket
         moContract = moMarket.Contract
         moMarkets = moContract.Markets
         moCalculationTimer = oCalculationTimer
         ' The given market is kept, because the handler only picks a market when moMarket is
         ' Nothing.
         If moMarkets.Complete Then moMarkets_MarketListComplete(moMarkets)
      End Sub


      ''' <summary>
      ''' Callback for the magnifier button cell at tag 36 in ToArray.
      ''' </summary>
      Private Sub OnClickContractWindow(state As Object)
      End Sub


      ''' <summary>
      ''' Callback for the "X" button cell at tag 37 in ToArray.
      ''' </summary>
      Private Sub OnRemoveLeg(state As Object)
      End Sub


      Private Sub moMarkets_MarketListComplete(poMarketList As APIPlus.MarketList) Handles moMarkets.MarketListComplete
         InfoTrace("StrategyLegGridRown.moMarkets_MarketListComplete(), {0}", poMarketList)
         ' A market passed to the constructor, or one picked earlier, is never replaced here.
         If moMarket Is Nothing Then
            ' --- We just select some market from this strategy
            Dim oMarket As APIPlus.Market = TryCast(moMarkets.GetFirstOptionMarkets(StrategyType.None, 0).Item(0), APIPlus.Market)
            ' The ATM search runs only for a market with an underlying whose ContractType is
            ' Future or BasisFuture.
            If oMarket IsNot Nothing AndAlso oMarket.Underlying IsNot Nothing AndAlso (oMarket.ContractType = ContractType.Future OrElse oMarket.ContractType = ContractType.BasisFuture) Then
               ' The at-the-money cash value of the underlying, computed with the ATM price method
               ' from that contract's UserData.
               Dim dATM As Nullable(Of Double) = modOptions.GetAtTheMoneyCash(oMarket.Underlying, oMarket.Underlying.Contract.UserData.ATMPriceMethod, FuturesPriceCalculationScopeType.FuturesAndOptions)
               Dim oExpiry As APIPlus.ContractExpiry = oMarket.Contract.Expiries(oMarket.ExpiryDate)
               If oExpiry IsNot Nothing Then
                  ' Picks the strike group closest to dATM within the market's own expiry, then
                  ' takes its call market.
                  Dim oStrikeGroup As APIPlus.ContractExpiryStrike = oExpiry.GetClosestStrikeGroup(dATM)
                  If oStrikeGroup IsNot Nothing Then moMarket = oStrikeGroup.CallMarket
               End If
            End If
            ' Falls back to the first market when the ATM search found nothing.
            If moMarket Is Nothing Then moMarket = oMarket
         End If
         ' The first leg is always a buy.
         CreateLeg(BuySell.Buy)
      End Sub


      ''' <summary>
      ''' Raised (on the thread that built it) when the row's leg is built: once the contract's
      ''' markets are loaded, and again when ChangeLeg gives it another side or market.
      ''' </summary>
      Public Event LegChanged As EventHandler


      ''' <summary>
      ''' The leg takes the side and market chosen in the grid's editors: its StrategyOptionLeg is
      ''' built again on them. No market (none fits the choice) or no change leaves the leg as it is.
      ''' </summary>
      Public Sub ChangeLeg(ByVal peBuySell As BuySell, ByVal poMarket As APIPlus.Market)
         ' Before any leg exists, or with no market chosen, the call does nothing.
         If moStrategyLeg Is Nothing OrElse poMarket Is Nothing Then Return
         ' Markets are compared by reference (Is), so an equal but distinct Market object still
         ' causes a rebuild.
         If peBuySell = moStrategyLeg.BuySell AndAlso poMarket Is moMarket Then Return
         RemoveHandler moStrategyLeg.Loaded, AddressOf StrategyLeg_Loaded
         RemoveHandler moStrategyLeg.CalculationComplete, AddressOf StrategyLeg_CalculationComplete
         moStrategyLeg.Dispose()
         moMarket = poMarket
         CreateLeg(peBuySell)
      End Sub


      Private Sub CreateLeg(ByVal peBuySell As BuySell)
         ' The ratio is always 1; only the side and the market vary.
         moStrategyLeg = New OptionStrategies.StrategyOptionLeg(moMarket, peBuySell, 1, FuturesPriceCalculationScopeType.FuturesAndOptions)
         AddHandler moStrategyLeg.Loaded, AddressOf StrategyLeg_Loaded
         AddHandler moStrategyLeg.CalculationComplete, AddressOf StrategyLeg_CalculationComplete
         ' The handlers are attached before Init, so any Loaded or CalculationComplete raised
         ' during Init still reaches this row.
         moStrategyLeg.Init(moCalculationTimer)
         RaiseEvent LegChanged(Me, System.EventArgs.Empty)
      End Sub


      ''' <summary>
      ''' Returns one grid row whose positions are fixed, with cells 0 to 38 matching the grid's
      ''' column tags. Any exception is traced and Nothing is returned.
      ''' </summary>
      Public Function ToArray() As Object()
         Dim oResult As Object() = Nothing
         Try

            ' Market cells fall back to Nothing or 0 while moMarket is unset, and leg cells do the
            ' same while moStrategyLeg is unset.
            Dim oValues As Object() = {ID,
                                 If(moStrategyLeg Is Nothing, BuySell.None, moStrategyLeg.BuySell),
                                 If(moStrategyLeg Is Nothing, 0, moStrategyLeg.Ratio),
                                 Quantity,
                                 moContract.ContractID,
                                 If(moMarket Is Nothing, Nothing, moMarket.Display.ExpiryDate),
                                 If(moMarket Is Nothing, Nothing, moMarket.LastTradingDate),
                                 DTE,
                                 If(moMarket Is Nothing, Nothing, moMarket.StrikeDetails.StrikePriceDisplay),
                                 If(moMarket Is Nothing, Nothing, moMarket.CallPut),
                                 If(moMarket Is Nothing, Nothing, moMarket.Display.ShortDescription(False)),
                                 If(moMarket Is Nothing, 0, moMarket.GetDepth().DisplayBestBid.Volume),
                                 If(moMarket Is Nothing, Nothing, moMarket.GetDepth().DisplayBestBid.Price),
                                 If(moMarket Is Nothing, Nothing, moMarket.GetDepth().DisplayBestOffer.Price),
                                 If(moMarket Is Nothing, 0, moMarket.GetDepth().DisplayBestOffer.Volume),
                                 BidEdge,
                                 If(moStrategyLeg Is Nothing, Nothing, Price.ToDisplayRounded(moMarket, moStrategyLeg.TheoPrice, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)),
                                 OfferEdge,
                                 NetEdge,
                                 If(moStrategyLeg Is Nothing, Nothing, moStrategyLeg.Delta),
                                 If(moStrategyLeg Is Nothing, Nothing, moStrategyLeg.VegaPrice),
                                 If(moStrategyLeg Is Nothing, Nothing, moStrategyLeg.Gamma),
                                 If(moStrategyLeg Is Nothing, Nothing, moStrategyLeg.ThetaPrice),
                                 If(moStrategyLeg Is Nothing, Nothing, moStrategyLeg.WeightedDelta),
                                 If(moStrategyLeg Is Nothing, Nothing, moStrategyLeg.VegaDollars),
                                 If(moStrategyLeg Is Nothing, 0, Math.Round(Price.ToCash(moMarket, moStrategyLeg.ThetaPrice).GetValueOrDefault)),
                                 If(moStrategyLeg Is Nothing, Nothing, moStrategyLeg.OEV),
                                 If(moStrategyLeg Is Nothing, Nothing, moStrategyLeg.OEG),
                                 If(moStrategyLeg Is Nothing, Nothing, moStrategyLeg.OET),
                                 LastTradePrice, ' --- These items will be updated on PerformUpdate
                                 LastTradeVolume,
                                 TTV,
                                 LastTradeTime,
                                 If(Quantity > 0, "Debit", "Credit"),
                                 "", ' --- Payoff current
                                 "", ' --- Click for edit
                                 New T4Grid.ButtonValue(APIPlus.Resources.GetImage(PngResource.Magnifier), AddressOf OnClickContractWindow, Nothing), ' --- Tag 36
                                 New T4Grid.ButtonValue("X", AddressOf OnRemoveLeg, Nothing), ' --- Tag 37
                                 Me}  ' --- The last Tag 38

            ' Returned from inside the Try, so oResult is reached only after an exception and is
            ' then Nothing.
            Return oValues

         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
         Return oResult
      End Function


      ''' <summary>
      ''' Finds the market of the same call/put and expiry at the next higher strike. With strikes
      ''' 100, 105 and 110 and a current strike of 105, it returns the 110 market.
      ''' </summary>
      Public Function NextMarket() As APIPlus.Market
         Dim oResult As APIPlus.Market = Nothing
         Try

            ' StrategyType is not filtered here, so markets of any strategy type that share the
            ' call/put and expiry take part.
            Dim oMarkets = From mkt In moMarkets Where mkt.CallPut = moMarket.CallPut AndAlso mkt.ExpiryDate = moMarket.ExpiryDate

            ' Strikes strictly above the current one, distinct and ascending, with a null strike
            ' counted as 0.
            Dim oStrikePrices = From s In (From mkt In oMarkets Select mkt.StrikePriceValue) Where s.GetValueOrDefault > moMarket.StrikePriceValue.GetValueOrDefault Distinct Order By s

            ' When no higher strike exists, First throws. The exception is caught below and
            ' Nothing is returned. Among markets tied at that strike, the first in list order wins
            ' because Order By is stable.
            Dim oNextMarket As APIPlus.Market = (From mkt In oMarkets Order By Math.Abs(mkt.StrikePriceValue.GetValueOrDefault - oStrikePrices.First.GetValueOrDefault)).FirstOrDefault

            oResult = oNextMarket

         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
         Return oResult
      End Function


      ''' <summary>
      ''' Returns every market that shares the current strategy type, call/put and strike (null
      ''' counted as 0), sorted by expiry. A market with moMarket unset or a failed query returns
      ''' Nothing.
      ''' </summary>
      Public Function GetMarketsByExpiration() As List(Of APIPlus.Market)
         Dim oResult As List(Of APIPlus.Market) = Nothing
         Try

            Dim oExpiries = (From mkt In moMarkets
                            Where mkt.StrategyType = moMarket.StrategyType AndAlso mkt.CallPut = moMarket.CallPut AndAlso
                           mkt.StrikePrice.GetValueOrDefault = moMarket.StrikePrice.GetValueOrDefault
                           Select mkt.ExpiryDate).Distinct.ToList

            ' Every market matching the first three conditions has its expiry in oExpiries, so the
            ' result is all of them. Two markets with the same expiry both stay, in list order.
            Dim oMarkets = (From mkt In moMarkets
                            Where mkt.StrategyType = moMarket.StrategyType AndAlso mkt.CallPut = moMarket.CallPut AndAlso
                           mkt.StrikePrice.GetValueOrDefault = moMarket.StrikePrice.GetValueOrDefault AndAlso
                           oExpiries.Contains(mkt.ExpiryDate)
                           Order By mkt.ExpiryDate).ToList

            oResult = oMarkets

         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
         Return oResult
      End Function


      ''' <summary>
      ''' Returns one market for each strike within the current strategy type, call/put and expiry,
      ''' sorted by strike, or Nothing on failure.
      ''' </summary>
      Public Function GetMarketsByStrike() As List(Of APIPlus.Market)
         Dim oResult As List(Of APIPlus.Market) = Nothing
         Try

            ' --- First select strike prices, and then find market for every strike price
            Dim oStrikePrices = From mkt In moMarkets Where mkt.StrategyType = moMarket.StrategyType AndAlso mkt.CallPut = moMarket.CallPut AndAlso mkt.ExpiryDate = moMarket.ExpiryDate Group By mkt.CallPut, mkt.ExpiryDate, mkt.StrikePrice.GetValueOrDefault Into Group Select Group.First

            ' The groups are keyed on StrikePrice but sorted on StrikePriceValue, and both treat
            ' null as 0.
            Dim oMarkets = (From mkt In oStrikePrices Order By mkt.StrikePriceValue.GetValueOrDefault).ToList

            oResult = oMarkets

         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
         Return oResult
      End Function


      ''' <summary>
      ''' Attached in CreateLeg and detached in ChangeLeg and Dispose.
      ''' </summary>
      Private Sub StrategyLeg_Loaded(sender As Object, e As EventArgs)
      End Sub

      Private Sub StrategyLeg_CalculationComplete(sender As Object, e As EventArgs)
      End Sub
   End Class

End Namespace
