Option Explicit On

Imports DALLEDEX.OptionsMath
Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.T4Grid
Imports DALLEDEX.APIPlus

Namespace OptionSheet.CellItems

    ''' <summary>
    ''' One option sheet cell showing the market data of one side (call or put) of one strike:
    ''' depth (bid/offer price, size, implied volatility, edge against theo), last trade, volume,
    ''' open interest and settlement, and their comparisons with the theoretical value. It
    ''' recomputes on each data handler Tick while started and takes the ATM colours on the ATM
    ''' strike.
    ''' </summary>
    Friend Class CellAtTheMoneyStrikeItem
        Inherits SheetCellItem
        Implements IDisposable

        ''' <summary>
        ''' Chooses both the value that UpdateDisplayText computes and the sheet format that
        ''' GetStyle picks. It is fixed for the life of the cell.
        ''' </summary>
        Private ReadOnly menDisplay As OptionSheetCellItemDisplayType
        Private ReadOnly menCallPut As CallPutType
        Private ReadOnly moStrikeGroup As ContractExpiryStrike
        ''' <summary>
        ''' Holds the option market of this side. It stays Nothing when the side is None, and then
        ''' UpdateDisplayText leaves the text empty. CashOf and CashText convert prices with this
        ''' market, so they are only reached inside the branch where it is set.
        ''' </summary>
        Private ReadOnly moStrikeMarket As APIPlus.Market
        Private ReadOnly moDynamicDataHandler As DynamicDataHandler
        Private ReadOnly moConfig As Config.SheetConfig
        ''' <summary>
        ''' Holds the text from the last tick. The grid paints this value, and each new result is
        ''' compared with it to decide whether to repaint. It starts empty, so the first tick that
        ''' finds any value reports a change.
        ''' </summary>
        Private mstrDisplayText As String = ""
        ''' <summary>
        ''' Start sets this flag and every tick clears it.
        ''' </summary>
        Private mblnForceUpdate As Boolean = True
        ''' <summary>
        ''' Once this is set, ticks are ignored and the cell paints as empty, even though the old
        ''' text is still held.
        ''' </summary>
        Private mbIsDisposed As Boolean = False

        ''' <summary>
        ''' Passes the grid, row and column to the base cell and throws if the handler, strike group
        ''' or config is Nothing. It ends with UpdateStyle, so the cell has its configured format
        ''' before the first tick; the text stays empty until a tick computes it.
        ''' </summary>
        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal poDynamicDataHandler As DynamicDataHandler, ByVal poStrikeGroup As ContractExpiryStrike, ByVal penCallPut As CallPutType, ByVal penDisplay As OptionSheetCellItemDisplayType, ByVal poConfig As Config.SheetConfig, ByVal piRow As Integer, ByVal piCol As Integer)
            MyBase.New(grid, piRow, piCol)
            If poDynamicDataHandler Is Nothing Then Throw New Exception("CellAtTheMoneyStrikeItem::New poDynamicDataHandler cannot be nothing")
            If poStrikeGroup Is Nothing Then Throw New Exception("CellAtTheMoneyStrikeItem::New poStrikeGroup cannot be nothing")
            If poConfig Is Nothing Then Throw New Exception("CellAtTheMoneyStrikeItem::New poConfig cannot be nothing")
            moDynamicDataHandler = poDynamicDataHandler
            moStrikeGroup = poStrikeGroup
            menCallPut = penCallPut
            menDisplay = penDisplay
            moConfig = poConfig
            ' With CallPut None no market is looked up, so the cell can never show data.
            If penCallPut <> CallPutType.None Then moStrikeMarket = poStrikeGroup.GetMarket(penCallPut)
            UpdateStyle()
        End Sub

        Public ReadOnly Property CallPut() As CallPutType
            Get
                Return menCallPut
            End Get
        End Property

        Public ReadOnly Property StrikeMarket() As APIPlus.Market
            Get
                Return moStrikeMarket
            End Get
        End Property

        Public ReadOnly Property StrikeGroup() As ContractExpiryStrike
            Get
                Return moStrikeGroup
            End Get
        End Property

        Public ReadOnly Property Display() As OptionSheetCellItemDisplayType
            Get
                Return menDisplay
            End Get
        End Property

        ''' <summary>Market data cells show no model output.</summary>
        Public ReadOnly Property ModelDisplay() As ModelOutputType
            Get
                Return ModelOutputType.Undefined
            End Get
        End Property

        ''' <summary>
        ''' Only the first call unhooks the tick handler; later calls do nothing. After this,
        ''' OnCustomizeDisplayText returns empty text.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not mbIsDisposed Then
                mbIsDisposed = True
                RemoveHandler moDynamicDataHandler.Tick, AddressOf moDynamicDataHandler_Tick
            End If
        End Sub

        ''' <summary>
        ''' The handler is removed before it is added, so calling Start twice does not subscribe
        ''' twice. A double subscription would make each tick recompute the cell twice. Removing a
        ''' handler that is not attached does nothing for a default event.
        ''' </summary>
        Public Overrides Sub Start()
            RemoveHandler moDynamicDataHandler.Tick, AddressOf moDynamicDataHandler_Tick
            AddHandler moDynamicDataHandler.Tick, AddressOf moDynamicDataHandler_Tick
            mblnForceUpdate = True
        End Sub

        ''' <summary>
        ''' Stopping only unhooks the handler. The last computed text and style stay on screen until
        ''' the next Start and tick.
        ''' </summary>
        Public Overrides Sub [Stop]()
            RemoveHandler moDynamicDataHandler.Tick, AddressOf moDynamicDataHandler_Tick
        End Sub

        ''' <summary>
        ''' Exceptions are traced here and not thrown back into the code that raises Tick. A failure
        ''' in one cell therefore does not stop the event from reaching the other handlers.
        ''' </summary>
        Private Sub moDynamicDataHandler_Tick(ByVal sender As Object, ByVal e As EventArgs.DynamicDataChangedEventArgs)
            If mbIsDisposed Then Return
            Try
                ' Market data changes without the handler's model changing, so every tick
                ' recomputes; only a real change of text or style repaints.
                mblnForceUpdate = False
                ' VB's Or evaluates both calls, unlike OrElse. The style is refreshed, for example
                ' when the ATM strike moves, even when the text also changed. OnUpdated is raised
                ' once if either call reports a change.
                If UpdateDisplayText() Or UpdateStyle() Then OnUpdated()
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Nothing is computed while painting: the grid gets the text cached by the last tick, or
        ''' empty text once the cell is disposed.
        ''' </summary>
        Public Overrides Sub OnCustomizeDisplayText(ByVal grid As T4Grid.T4Grid, ByVal e As CustomFormatTextEventArgs)
            MyBase.OnCustomizeDisplayText(grid, e)
            e.FormattedValue = If(mbIsDisposed, "", mstrDisplayText)
        End Sub

        ''' <summary>The theoretical value (cash) of this side at the given underlying cash.</summary>
        Private Function GetTheoCash(ByVal pdblUnderlyingCash As Double?) As Double?
            ' Reads the volatility from the profile's curve at this strike and the given
            ' underlying, then prices this side with the profile's model. It returns Nothing when
            ' there is no profile or no underlying. A missing volatility is passed to the model as
            ' it is.
            Dim loProfile As VolatilityProfileBase = moDynamicDataHandler.Profile
            If loProfile Is Nothing OrElse Not pdblUnderlyingCash.HasValue Then Return Nothing
            Dim ldblVol As Double? = loProfile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, pdblUnderlyingCash)
            Return loProfile.Model.GetValue(ModelOutputType.TheoreticalPrice, menCallPut, pdblUnderlyingCash, moStrikeGroup.StrikeCash, ldblVol, False)
        End Function

        ''' <summary>The implied volatility of an option price (cash) of this side.</summary>
        Private Function GetImpliedVol(ByVal pdblUnderlyingCash As Double?, ByVal pdblOptionCash As Double?) As Double?
            ' Inverts the model: it finds the volatility at which this side's theoretical value
            ' equals the given option cash. It returns Nothing when the profile or either input is
            ' missing.
            Dim loProfile As VolatilityProfileBase = moDynamicDataHandler.Profile
            If loProfile Is Nothing OrElse Not pdblUnderlyingCash.HasValue OrElse Not pdblOptionCash.HasValue Then Return Nothing
            Return loProfile.Model.GetImpliedVolatility(menCallPut, pdblUnderlyingCash, moStrikeGroup.StrikeCash, pdblOptionCash, False)
        End Function

        ''' <summary>
        ''' Converts a market price to cash with this strike's market, so it can be compared with
        ''' model values. A price without a value comes back as Nothing.
        ''' </summary>
        Private Function CashOf(ByVal poPrice As Price?) As Double?
            If Not poPrice.HasValue Then Return Nothing
            Return CDbl(Price.ToCash(moStrikeMarket, poPrice.Value))
        End Function

        ''' <summary>
        ''' Converts a cash amount back to this market's price units and rounds it to the global
        ''' theo precision. Differences such as edge are therefore shown in the same units as the
        ''' prices. A negative amount keeps its sign.
        ''' </summary>
        Private Function CashText(ByVal pdblCash As Double) As String
            Return Price.ToDisplayRounded(moStrikeMarket, Price.FromCash(moStrikeMarket, pdblCash), Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
        End Function

        ''' <summary>
        ''' An absent volatility gives empty text. Otherwise the value is formatted with the global
        ''' volatility format.
        ''' </summary>
        Private Function VolText(ByVal pdblVol As Double?) As String
            If Not pdblVol.HasValue Then Return ""
            Return String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.VolatilityPrecisionFullFormat, pdblVol.Value)
        End Function

        ''' <summary>The underlying's settlement in cash, or Nothing.</summary>
        Private Function GetUnderlyingSettleCash() As Double?
            ' Finds the underlying market through the profile and reads its reference settlement.
            ' The settlement is converted with its own market, the underlying, and not with this
            ' strike's market. It returns Nothing when there is no profile, no underlying, no
            ' settlement or no settlement value.
            Dim lmktUnderlying As Market = Nothing
            If moDynamicDataHandler.Profile Is Nothing OrElse Not moDynamicDataHandler.Profile.TryGetUnderlyingMarket(lmktUnderlying) Then Return Nothing
            Dim loSett As MarketSettlement = lmktUnderlying.Reference.GetSettlement()
            If loSett Is Nothing OrElse Not loSett.DisplaySettlement.HasValue Then Return Nothing
            Return CDbl(Price.ToCash(loSett.Market, loSett.DisplaySettlement.Value))
        End Function

        ''' <summary>
        ''' Rebuilds the text from scratch on every call. Any missing piece of data leaves the empty
        ''' string, so the cell blanks instead of keeping a stale value. It returns True only when
        ''' the new text differs from the cached text. On an exception the old text is kept and
        ''' False is returned.
        ''' </summary>
        Private Function UpdateDisplayText() As Boolean
            Dim lstrText As String = ""
            Try
                If moStrikeMarket IsNot Nothing Then
                    ' Read once per call. It is the underlying level used for every implied
                    ' volatility and theo in the depth, trade and settle-less-theo cells. Only the
                    ' at-settle cells use the underlying's settlement instead.
                    Dim ldblATMCash As Double? = moDynamicDataHandler.AtTheMoneyCash
                    Select Case menDisplay
                        Case OptionSheetCellItemDisplayType.BidPrice, OptionSheetCellItemDisplayType.OfferPrice,
                             OptionSheetCellItemDisplayType.BidVolume, OptionSheetCellItemDisplayType.OfferVolume,
                             OptionSheetCellItemDisplayType.BidVolatility, OptionSheetCellItemDisplayType.OfferVolatility,
                             OptionSheetCellItemDisplayType.BidEdge, OptionSheetCellItemDisplayType.OfferEdge
                            ' All eight depth cells read the display best bid or the display best
                            ' offer of this market.
                            Dim loDepth As MarketDepth = moStrikeMarket.GetDepth()
                            If loDepth IsNot Nothing Then
                                ' Picks the side of the book. It also sets the sign of the edge
                                ' further down.
                                Dim lblnBid As Boolean = (menDisplay = OptionSheetCellItemDisplayType.BidPrice OrElse menDisplay = OptionSheetCellItemDisplayType.BidVolume OrElse
                                                          menDisplay = OptionSheetCellItemDisplayType.BidVolatility OrElse menDisplay = OptionSheetCellItemDisplayType.BidEdge)
                                Dim loPV As PriceVolume = If(lblnBid, loDepth.DisplayBestBid, loDepth.DisplayBestOffer)
                                ' A side with no price blanks every depth cell, including its
                                ' size.
                                If loPV IsNot Nothing AndAlso loPV.Price.HasValue Then
                                    Select Case menDisplay
                                        Case OptionSheetCellItemDisplayType.BidPrice, OptionSheetCellItemDisplayType.OfferPrice
                                            lstrText = Price.ToDisplay(moStrikeMarket, loPV.Price)
                                        Case OptionSheetCellItemDisplayType.BidVolume, OptionSheetCellItemDisplayType.OfferVolume
                                            lstrText = loPV.Volume.ToString()
                                        Case OptionSheetCellItemDisplayType.BidVolatility, OptionSheetCellItemDisplayType.OfferVolatility
                                            ' Gives the volatility that would make the model's
                                            ' value equal to the quoted price, with the underlying
                                            ' at the ATM level.
                                            lstrText = VolText(GetImpliedVol(ldblATMCash, CashOf(loPV.Price)))
                                        Case Else
                                            ' Edge is what the quote gives away against theo: theo less
                                            ' the bid, the offer less theo.
                                            Dim ldblTheo As Double? = GetTheoCash(ldblATMCash)
                                            If ldblTheo.HasValue Then
                                                ' This has a value because loPV.Price was checked to
                                                ' have one above.
                                                Dim ldblQuote As Double = CashOf(loPV.Price).Value
                                                ' Example: with theo 2.50, a bid of 2.30 gives an
                                                ' edge of 0.20 and an offer of 2.70 gives 0.20. A
                                                ' quote that crosses theo gives a negative edge.
                                                lstrText = CashText(If(lblnBid, ldblTheo.Value - ldblQuote, ldblQuote - ldblTheo.Value))
                                            End If
                                    End Select
                                End If
                            End If

                        Case OptionSheetCellItemDisplayType.LastTradedPrice, OptionSheetCellItemDisplayType.LastTradedTotalVolume,
                             OptionSheetCellItemDisplayType.NetChange, OptionSheetCellItemDisplayType.TTV,
                             OptionSheetCellItemDisplayType.LastPriceOverTheo, OptionSheetCellItemDisplayType.LastPriceUnderTheo,
                             OptionSheetCellItemDisplayType.LastDiffOverTheo, OptionSheetCellItemDisplayType.LastDiffUnderTheo
                            ' The trade cells read the last trade, net change and total traded
                            ' volume of this market.
                            Dim loTrade As MarketTrade = moStrikeMarket.GetTrade()
                            If loTrade IsNot Nothing Then
                                Select Case menDisplay
                                    Case OptionSheetCellItemDisplayType.LastTradedPrice
                                        ' Both the price cell and the last-volume cell show only
                                        ' when a last trade price exists.
                                        If loTrade.DisplayLastTradePrice.HasValue Then lstrText = loTrade.DisplayLastTradePriceString
                                    Case OptionSheetCellItemDisplayType.LastTradedTotalVolume
                                        If loTrade.DisplayLastTradePrice.HasValue Then lstrText = loTrade.DisplayLastTradeVolume.ToString()
                                    Case OptionSheetCellItemDisplayType.NetChange
                                        lstrText = loTrade.DisplayNetChange
                                    Case OptionSheetCellItemDisplayType.TTV
                                        ' A total traded volume of zero shows as blank and not as
                                        ' 0.
                                        If loTrade.TotalTradedVolume > 0 Then lstrText = loTrade.TotalTradedVolume.ToString()
                                    Case Else
                                        ' The over/under cells show only on their own side of theo:
                                        ' the price itself or its distance from theo.
                                        Dim ldblLast As Double? = CashOf(loTrade.DisplayLastTradePrice)
                                        Dim ldblTheo As Double? = GetTheoCash(ldblATMCash)
                                        If ldblLast.HasValue AndAlso ldblTheo.HasValue Then
                                            ' Example: last 3.10 and theo 3.00 give a diff of
                                            ' 0.10. The Over cells then show the price and 0.10,
                                            ' and the Under cells are blank. If the last price
                                            ' equals theo, all four cells are blank.
                                            Dim ldblDiff As Double = ldblLast.Value - ldblTheo.Value
                                            Select Case menDisplay
                                                Case OptionSheetCellItemDisplayType.LastPriceOverTheo
                                                    If ldblDiff > 0 Then lstrText = loTrade.DisplayLastTradePriceString
                                                Case OptionSheetCellItemDisplayType.LastPriceUnderTheo
                                                    If ldblDiff < 0 Then lstrText = loTrade.DisplayLastTradePriceString
                                                Case OptionSheetCellItemDisplayType.LastDiffOverTheo
                                                    If ldblDiff > 0 Then lstrText = CashText(ldblDiff)
                                                Case OptionSheetCellItemDisplayType.LastDiffUnderTheo
                                                    ' The Under distance is shown as a positive number.
                                                    ' A diff of -0.10 displays as 0.10.
                                                    If ldblDiff < 0 Then lstrText = CashText(-ldblDiff)
                                            End Select
                                        End If
                                End Select
                            End If

                        Case Else
                            ' Settlement and open interest cells.
                            Dim loSett As MarketSettlement = moStrikeMarket.GetSettlement()
                            If loSett IsNot Nothing Then
                                Dim ldblSettle As Double? = CashOf(loSett.DisplaySettlement)
                                Select Case menDisplay
                                    Case OptionSheetCellItemDisplayType.OpenInterest
                                        lstrText = loSett.DisplayOpenInterest
                                    Case OptionSheetCellItemDisplayType.OpenInterestNetChange
                                        ' The change is blank only when both the current and the
                                        ' previous open interest are zero. Example: 1200 against
                                        ' 1150 shows 50, and 0 against 300 shows -300.
                                        If loSett.OpenInterest <> 0 OrElse loSett.PrevOpenInterest <> 0 Then lstrText = (loSett.OpenInterest - loSett.PrevOpenInterest).ToString()
                                    Case OptionSheetCellItemDisplayType.SettlementPrice
                                        If loSett.DisplaySettlement.HasValue Then lstrText = Price.ToDisplay(moStrikeMarket, loSett.DisplaySettlement)
                                    Case OptionSheetCellItemDisplayType.SettleLessTheoOverTheo, OptionSheetCellItemDisplayType.SettleLessTheoUnderTheo
                                        Dim ldblTheo As Double? = GetTheoCash(ldblATMCash)
                                        If ldblSettle.HasValue AndAlso ldblTheo.HasValue Then
                                            Dim ldblDiff As Double = ldblSettle.Value - ldblTheo.Value
                                            ' Example: settle 2.20 against theo 2.00 shows 0.20 in
                                            ' the Over cell. Settle 1.80 against theo 2.00 shows
                                            ' -0.20 in the Under cell, with its sign kept.
                                            If menDisplay = OptionSheetCellItemDisplayType.SettleLessTheoOverTheo AndAlso ldblDiff > 0 Then lstrText = CashText(ldblDiff)
                                            If menDisplay = OptionSheetCellItemDisplayType.SettleLessTheoUnderTheo AndAlso ldblDiff < 0 Then lstrText = CashText(ldblDiff)
                                        End If
                                    Case OptionSheetCellItemDisplayType.SettleLessTheoAtSettleOverTheoAtSettle, OptionSheetCellItemDisplayType.SettleLessTheoAtSettleUnderTheoAtSettle
                                        ' Against the theo repriced at the underlying's settlement.
                                        Dim ldblTheo As Double? = GetTheoCash(GetUnderlyingSettleCash())
                                        If ldblSettle.HasValue AndAlso ldblTheo.HasValue Then
                                            Dim ldblDiff As Double = ldblSettle.Value - ldblTheo.Value
                                            If menDisplay = OptionSheetCellItemDisplayType.SettleLessTheoAtSettleOverTheoAtSettle AndAlso ldblDiff > 0 Then lstrText = CashText(ldblDiff)
                                            If menDisplay = OptionSheetCellItemDisplayType.SettleLessTheoAtSettleUnderTheoAtSettle AndAlso ldblDiff < 0 Then lstrText = CashText(ldblDiff)
                                        End If
                                    Case OptionSheetCellItemDisplayType.SettleVol, OptionSheetCellItemDisplayType.SettleVolLessVolAtSettle
                                        ' The volatility the settlement implies at the underlying's
                                        ' settlement, alone or less the curve's volatility there.
                                        Dim ldblUndSettle As Double? = GetUnderlyingSettleCash()
                                        ' Both values depend on the underlying's settlement. The
                                        ' cell is blank when that settlement, this settlement or
                                        ' the profile is missing.
                                        Dim ldblSettleVol As Double? = GetImpliedVol(ldblUndSettle, ldblSettle)
                                        If ldblSettleVol.HasValue Then
                                            If menDisplay = OptionSheetCellItemDisplayType.SettleVol Then
                                                lstrText = VolText(ldblSettleVol)
                                            Else
                                                ' This branch is only reached after GetImpliedVol
                                                ' found a profile and returned a value. The curve is
                                                ' read at the same underlying settlement.
                                                Dim ldblVolAtSettle As Double? = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, ldblUndSettle)
                                                ' Example: a settlement volatility of 0.25 against a
                                                ' curve volatility of 0.23 shows 0.02 in the
                                                ' volatility format.
                                                If ldblVolAtSettle.HasValue Then lstrText = VolText(ldblSettleVol.Value - ldblVolAtSettle.Value)
                                            End If
                                        End If
                                End Select
                            End If
                    End Select
                End If
            Catch ex As Exception
                ' The failure is traced and the previous text stays cached, so the cell is not
                ' repainted.
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
                Return False
            End Try

            ' Text that is unchanged returns False, so a tick with no visible change does not
            ' repaint the cell.
            If Not mstrDisplayText.Equals(lstrText) Then
                mstrDisplayText = lstrText
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Builds a new style from the settings and merges it into the cell's style only when the
        ''' two differ. It returns True then, so the tick repaints. Errors are traced and give
        ''' False.
        ''' </summary>
        Private Function UpdateStyle() As Boolean
            Try
                Dim loStyle As Style = GetStyle()
                ' The equality check keeps a tick from repainting when nothing in the format or
                ' the ATM state has changed.
                If Style Is Nothing OrElse Not Style.Equals(loStyle) Then
                    Style.Merge(loStyle)
                    Return True
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return False
        End Function

        ''' <summary>The configured format of the display type, with the ATM colours on the ATM strike.</summary>
        Private Function GetStyle() As Style
            ' A new style is built on every call from the current settings. Changes to the formats
            ' or the zoom apply on the next tick.
            Dim lstyle As New Style
            Dim loFormats = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats
            Dim loFormat As StyleBgFcFszFsty = Nothing
            ' A display type that is not listed leaves loFormat Nothing. The style then carries
            ' only the ATM colours, or nothing at all.
            Select Case menDisplay
                Case OptionSheetCellItemDisplayType.BidPrice, OptionSheetCellItemDisplayType.OfferPrice
                    loFormat = loFormats.EOPriceFormat
                Case OptionSheetCellItemDisplayType.BidVolatility, OptionSheetCellItemDisplayType.OfferVolatility
                    loFormat = loFormats.EOVolatilityFormat
                Case OptionSheetCellItemDisplayType.BidVolume, OptionSheetCellItemDisplayType.OfferVolume
                    loFormat = loFormats.SizeFormat
                Case OptionSheetCellItemDisplayType.BidEdge, OptionSheetCellItemDisplayType.OfferEdge
                    loFormat = loFormats.EdgeFormat
                Case OptionSheetCellItemDisplayType.LastTradedPrice
                    loFormat = loFormats.LastTradeFormat
                Case OptionSheetCellItemDisplayType.LastTradedTotalVolume
                    loFormat = loFormats.LastTradeVolumeFormat
                Case OptionSheetCellItemDisplayType.LastPriceOverTheo, OptionSheetCellItemDisplayType.LastPriceUnderTheo
                    loFormat = loFormats.LastTradePriceOverUnderFormat
                Case OptionSheetCellItemDisplayType.LastDiffOverTheo, OptionSheetCellItemDisplayType.LastDiffUnderTheo
                    loFormat = loFormats.LastTradeDiffOverUnderFormat
                Case OptionSheetCellItemDisplayType.NetChange
                    loFormat = loFormats.NetChangeFormat
                Case OptionSheetCellItemDisplayType.TTV
                    loFormat = loFormats.TotalTradeFormat
                Case OptionSheetCellItemDisplayType.OpenInterest
                    loFormat = loFormats.OpenInterestFormat
                Case OptionSheetCellItemDisplayType.OpenInterestNetChange
                    loFormat = loFormats.OINetChangeFormat
                Case OptionSheetCellItemDisplayType.SettlementPrice
                    loFormat = loFormats.SettlementFormat
                Case OptionSheetCellItemDisplayType.SettleLessTheoOverTheo
                    loFormat = loFormats.SettleLessTheoOverTheo
                Case OptionSheetCellItemDisplayType.SettleLessTheoUnderTheo
                    loFormat = loFormats.SettleLessTheoUnderTheo
                Case OptionSheetCellItemDisplayType.SettleLessTheoAtSettleOverTheoAtSettle
                    loFormat = loFormats.SettleLessTheoAtSettleOverFormat
                Case OptionSheetCellItemDisplayType.SettleLessTheoAtSettleUnderTheoAtSettle
                    loFormat = loFormats.SettleLessTheoAtSettleUnderFormat
                Case OptionSheetCellItemDisplayType.SettleVol
                    loFormat = loFormats.SettleVolFormat
                Case OptionSheetCellItemDisplayType.SettleVolLessVolAtSettle
                    loFormat = loFormats.SettleVolLessVolAtSettleFormat
            End Select
            If loFormat IsNot Nothing Then
                lstyle.BackColor = loFormat.BackColor
                lstyle.ForeColor = loFormat.FontColor
                ' The zoom scales the configured size. Example: a font size of 9 with a zoom of
                ' 1.5 gives 13.5.
                lstyle.FontSize = loFormat.FontSize * loFormats.OptionSheetZoom
                lstyle.FontStyle = loFormat.FontStyle
            End If
            ' This runs after the configured format, so on the ATM strike the ATM background and
            ' font colours replace the format's colours. Font size and style are kept. Because it
            ' is checked on every tick, a move of the ATM strike changes the colours through
            ' UpdateStyle.
            If moDynamicDataHandler.IsStrikeAtTheMoney(moStrikeGroup.StrikeCash) Then
                lstyle.BackColor = loFormats.ATMFormat.BackColor
                lstyle.ForeColor = loFormats.ATMFormat.FontColor
            End If
            Return lstyle
        End Function

    End Class

End Namespace
