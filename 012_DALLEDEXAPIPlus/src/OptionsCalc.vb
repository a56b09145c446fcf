''' <summary>
''' Turns a market's quotes into an at-the-money cash price. The chosen method decides which price
''' is used: the bid, the offer, their midpoint, the settlement, the last trade, or the last trade
''' clamped to the bid and offer. The overload that takes a Market gets depth, settlement and trade
''' from its reference. When the scope is StaticPrice, it tries the user's static price first and
''' then falls back to the quote-based overload. A missing source or a traced exception returns
''' Nothing.
''' </summary>
Public Class OptionsCalc

    ''' <summary>
    ''' Calculate ATM Cash price
    ''' </summary>
    Public Shared Function GetAtTheMoneyCash(ByVal depth As MarketDepth, ByVal settlement As MarketSettlement, ByVal lasttrade As MarketTrade, ByVal pricemethod As FuturesPriceCalculationType) As Nullable(Of Double)
        Dim retval As Nullable(Of Double) = Nothing
        Try
            Select Case pricemethod
                Case FuturesPriceCalculationType.MidPrice
                    ' The midpoint needs both sides of the book; with only one side present, the
                    ' result stays Nothing.
                    If Not depth Is Nothing AndAlso depth.DisplayBestBid.Price.HasValue AndAlso depth.DisplayBestOffer.Price.HasValue Then
                        retval = Price.ToCash(depth.Market, Price.Midpoint(depth.DisplayBestBid.Price, depth.DisplayBestOffer.Price))
                    End If
                Case FuturesPriceCalculationType.BidPrice
                    If Not depth Is Nothing AndAlso depth.DisplayBestBid.Price.HasValue Then
                        retval = Price.ToCash(depth.Market, depth.DisplayBestBid.Price)
                    End If
                Case FuturesPriceCalculationType.AskPrice
                    If Not depth Is Nothing AndAlso depth.DisplayBestOffer.Price.HasValue Then
                        retval = Price.ToCash(depth.Market, depth.DisplayBestOffer.Price)
                    End If
                Case FuturesPriceCalculationType.SettlementPrice
                    If Not settlement Is Nothing AndAlso settlement.Price.HasValue Then
                        retval = Price.ToCash(settlement.Market, settlement.Price)
                    End If
                Case FuturesPriceCalculationType.LastTradedPrice
                    If Not lasttrade Is Nothing AndAlso Not lasttrade.LastTrade.IsEmpty Then
                        retval = Price.ToCash(lasttrade.Market, lasttrade.LastTrade.Price)
                    End If
                ' Clamps the last trade into the displayed bid and offer band. With bid 99 and
                ' offer 101, a last trade of 102 gives 101, 98 gives 99, and 100 stays 100. A
                ' missing side of the book removes that bound.
                Case FuturesPriceCalculationType.MarketPrice
                    If Not lasttrade Is Nothing AndAlso Not lasttrade.LastTrade.IsEmpty AndAlso Not depth Is Nothing Then
                        '  Use BBO if available
                        '  If MarketPrice > AskPrice, use AskPrice
                        '  Else If MarketPrice < BidPrice, use BidPrice
                        '  Else, use MarketPrice as the center
                        If Not depth.DisplayBestOffer.Price Is Nothing AndAlso lasttrade.LastTrade.Price > depth.DisplayBestOffer.Price Then
                            retval = Price.ToCash(depth.Market, depth.DisplayBestOffer.Price)
                        ElseIf Not depth.DisplayBestBid.Price Is Nothing AndAlso lasttrade.LastTrade.Price < depth.DisplayBestBid.Price Then
                            retval = Price.ToCash(depth.Market, depth.DisplayBestBid.Price)
                        Else
                            ' Converts using the trade's market, while the two clamped branches
                            ' use the depth's market.
                            retval = Price.ToCash(lasttrade.Market, lasttrade.LastTrade.Price)
                        End If
                    End If
                ' Unlisted methods give Nothing.
                Case Else
                    retval = Nothing
            End Select
        Catch ex As Exception
            Trace.WriteLine(String.Format("Util::GetAtTheMoneyCash Error: {0}", ex.ToString))
        End Try

        Return retval
    End Function

    Public Shared Function GetAtTheMoneyCash(ByVal market As Market, ByVal pricemethod As FuturesPriceCalculationType, ByVal pricescope As FuturesPriceCalculationScopeType) As Nullable(Of Double)
        Dim retval As Nullable(Of Double) = Nothing

        Try
            Dim marketdepth As MarketDepth = Nothing
            Dim marketsettlement As MarketSettlement = Nothing
            Dim markettrade As MarketTrade = Nothing

            ' A Nothing market leaves all three sources Nothing, so the fallback returns Nothing.
            If Not market Is Nothing Then
                marketdepth = market.Reference.GetDepth
                marketsettlement = market.Reference.GetSettlement
                markettrade = market.Reference.GetTrade
            End If
            ' The static price is read from the depth's market, so it is used only when depth is
            ' available and a value is set.
            If pricescope = FuturesPriceCalculationScopeType.StaticPrice AndAlso Not marketdepth Is Nothing AndAlso marketdepth.Market.UserStaticPrice.HasValue Then
                retval = Price.ToCash(marketdepth.Market, marketdepth.Market.UserStaticPrice)
            End If
            ' This fallback also runs when ToCash returned no value for the static price.
            If Not retval.HasValue Then
                retval = GetAtTheMoneyCash(marketdepth, marketsettlement, markettrade, pricemethod)
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("Util::GetAtTheMoneyCash Error: {0}", ex.ToString))
        End Try

        Return retval
    End Function


End Class
