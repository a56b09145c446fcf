' Holds the option-sheet and volatility-graph choices as enums whose Description attributes carry
' their display text, plus small helpers for pricing, formatting and order entry. The at-the-money
' price path runs from the public GetAtTheMoneyCash overloads, which take the contract's
' ATMPriceMethod and the FuturePrice scope. They pass through the Friend overload, which loads the
' market's depth, settlement and last trade and prefers a user static price. They end in the
' private overload, which picks a price by method and converts it to cash. Most helpers catch and
' trace any exception and return their default.
Imports DALLEDEX.APIPlus
Imports System.ComponentModel

Public Module modOptions
    ''' <summary>
    ''' Chooses how a skew is drawn: through the volume points or smoothed. The Undefined member's
    ''' description is the prompt shown before a choice is made.
    ''' </summary>
    Public Enum DrawSkewMethodType
        <Description("Click to edit...")>
        Undefined

        <Description("Thru Vols")>
        ThruPoints

        <Description("Smooth Vols")>
        SmoothPoints
    End Enum

    ''' <summary>
    ''' The interpolation choices when the skew passes through the points;
    ''' GetKnotInterpolationMethod maps each one to a KnotInterpolationMethodType.
    ''' </summary>
    Public Enum ThruPointsMethodType
        <Description("Click to edit...")>
        Undefined

        <Description("Linear")>
        Linear

        <Description("Monotone")>
        Monotone

        <Description("Catmull-Rom")>
        CatmullRom

        <Description("Cubic Spline")>
        CubicSpline
    End Enum

    Public Enum SmoothVolatilityPointsMethodType
        <Description("Click to edit...")>
        Undefined

        <Description("Curves")>
        Curves
    End Enum

    ''' <summary>
    ''' Maps each defined through-points choice to the knot method of the same name. Undefined
    ''' reaches Case Else, and Nothing there becomes the default (zero) value of
    ''' KnotInterpolationMethodType, not a null.
    ''' </summary>
    Public Function GetKnotInterpolationMethod(ByVal value As ThruPointsMethodType) As KnotInterpolationMethodType
        Select Case value
            Case ThruPointsMethodType.CatmullRom
                Return KnotInterpolationMethodType.CatmullRom
            Case ThruPointsMethodType.CubicSpline
                Return KnotInterpolationMethodType.CubicSpline
            Case ThruPointsMethodType.Linear
                Return KnotInterpolationMethodType.Linear
            Case ThruPointsMethodType.Monotone
                Return KnotInterpolationMethodType.Monotone
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Only Curves has a knot mapping; Undefined yields the default zero value of
    ''' KnotInterpolationMethodType, as in the overload above.
    ''' </summary>
    Public Function GetKnotInterpolationMethod(ByVal value As SmoothVolatilityPointsMethodType) As KnotInterpolationMethodType
        Select Case value
            Case SmoothVolatilityPointsMethodType.Curves
                Return KnotInterpolationMethodType.Curves
            Case Else
                Return Nothing
        End Select
    End Function

    Public Const DEFAULTVOLATILITYINCREMENT As Double = 0.001
    Public Const STRIKECASHMAX As Double = 9999999
    Public Const STRIKECASHMIN As Double = -999999
    ''' <summary>
    ''' The days-to-expiry threshold at or below which GetDTEDisplayString shows "0" instead of the
    ''' value.
    ''' </summary>
    Public Const MINTIME As Single = 0.0000000001
    ''' <summary>
    ''' The result starts as CStr of the enum, which is its numeric text. A value with no case, such
    ''' as 0, which FastFilterOperator has no member for, comes back as "0". Between and Excluding
    ''' give words, the rest comparison symbols.
    ''' </summary>
    Public Function GetOperatorSymbol(ByVal fop As FastFilterOperator) As String
        Dim strOperator As String = CStr(fop)
        Try
            Select Case fop
                Case FastFilterOperator.Between
                    strOperator = "between"
                Case FastFilterOperator.Excluding
                    strOperator = "excluding"
                Case FastFilterOperator.GreaterThan
                    strOperator = ">"
                Case FastFilterOperator.GreaterThanOrEqualTo
                    strOperator = ">="
                Case FastFilterOperator.LessThan
                    strOperator = "<"
                Case FastFilterOperator.LessThanOrEqualTo
                    strOperator = "<="
                Case FastFilterOperator.EqualTo
                    strOperator = "="
                Case FastFilterOperator.NotEqualTo
                    strOperator = "<>"
            End Select
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return strOperator
    End Function

    ''' <summary>
    ''' Sums the counts of Saturdays and of Sundays crossed between the two dates. For example, a
    ''' Friday start and the following Monday end give 1 + 1 = 2.
    ''' </summary>
    Public Function CountWeekendDays(ByVal oStartDate As DateTime, ByVal oEndDate As DateTime) As Integer
        Dim iRetVal As Integer = 0
        Try
            ' The result is the sum of two WeekOfYear DateDiff counts, one with the week starting
            ' Saturday and one with it starting Sunday. It is negative when the end date is before
            ' the start date, and 0 if either call throws.
            Dim iCountWedesdaystoSunday As Nullable(Of Long) = DateDiff(DateInterval.WeekOfYear, oStartDate, oEndDate, FirstDayOfWeek.Saturday, FirstWeekOfYear.Jan1)
            Dim iCountSundaystoWednesday As Nullable(Of Long) = DateDiff(DateInterval.WeekOfYear, oStartDate, oEndDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            If iCountSundaystoWednesday.HasValue AndAlso iCountWedesdaystoSunday.HasValue Then iRetVal = iCountSundaystoWednesday.Value + iCountWedesdaystoSunday.Value
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return iRetVal
    End Function

    ''' <summary>
    ''' Builds the days-to-expiry label. With a manual value the text is the manual value in
    ''' parentheses followed by "M", so 12.5 gives " (12.5)M". Otherwise it is the computed value
    ''' plus any nonzero adjustment in parentheses, so 3.25 with -0.5 gives "3.25 (-.5)". The
    ''' ".####" format keeps up to four decimals and drops the leading zero.
    ''' </summary>
    Public Function GetDTEDisplayString( _
    ByVal dte As Nullable(Of Double), _
    ByVal allowmanualdte As Boolean, _
    ByVal manualdte As Double, _
    ByVal adjustdte As Nullable(Of Double)) As String

        Dim s As String = ""
        Try
            Dim dtestr As String = ""
            If allowmanualdte Then
                dtestr = String.Format(" ({0:.####})", manualdte)
                s = String.Format("{0:.####}{1}", dtestr, "M")
            Else
                Dim adjustdtestr As String = ""
                If adjustdte.HasValue AndAlso adjustdte <> 0 Then adjustdtestr = String.Format(" ({0:.####})", adjustdte)
                If dte.HasValue Then dtestr = String.Format("{0:.####}", dte)
                ' A null dte makes the comparison Nothing, which If treats as false, so the Not
                ' HasValue test is what turns a missing value into "0". Any value at or below
                ' MINTIME also shows as "0".
                If dte <= MINTIME OrElse Not dte.HasValue Then dtestr = "0"
                s = String.Format("{0:.####}{1}", dtestr, adjustdtestr)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return s
    End Function
    ''' <summary>
    ''' get the at-the-money price in cash for the given price method
    ''' </summary>
    ''' <param name="market">the market</param>
    ''' <returns>at-the-money cash value</returns>
    Private Function GetAtTheMoneyCash( _
    ByVal market As Market, _
    ByVal depth As MarketDepth, _
    ByVal settlement As MarketSettlement, _
    ByVal lasttrade As MarketTrade, _
    ByVal pricemethod As FuturesPriceCalculationType) As Nullable(Of Double)

        Dim atmstrikecash As Nullable(Of Double) = Nothing
        Try
            Select Case pricemethod
                Case FuturesPriceCalculationType.MidBidAsk
                    If Not depth Is Nothing AndAlso _
                    depth.DisplayBestBid.Price.HasValue AndAlso _
                    depth.DisplayBestOffer.Price.HasValue Then
                        atmstrikecash = Price.ToCash(market, Price.Midpoint(depth.DisplayBestBid.Price, depth.DisplayBestOffer.Price))
                    End If
                ' This method uses the best bid alone; no midpoint is taken.
                Case FuturesPriceCalculationType.MidPointBid
                    If Not depth Is Nothing AndAlso depth.DisplayBestBid.Price.HasValue Then
                        atmstrikecash = Price.ToCash(market, depth.DisplayBestBid.Price)
                    End If
                ' This method uses the best offer alone.
                Case FuturesPriceCalculationType.MidPointAsk
                    If Not depth Is Nothing AndAlso depth.DisplayBestOffer.Price.HasValue Then
                        atmstrikecash = Price.ToCash(market, depth.DisplayBestOffer.Price)
                    End If
                Case FuturesPriceCalculationType.Settle
                    If Not settlement Is Nothing AndAlso settlement.Price.HasValue Then
                        atmstrikecash = Price.ToCash(market, settlement.Price)
                    End If
                Case FuturesPriceCalculationType.LastTrade
                    If Not lasttrade Is Nothing AndAlso Not lasttrade.LastTrade.IsEmpty Then
                        atmstrikecash = Price.ToCash(market, lasttrade.LastTrade.Price)
                    End If
                ' Clamps the last trade into the displayed bid/offer range. With bid 99, offer 101
                ' and last 102 the offer, 101, is used; with last 98 the bid, 99, is used; with
                ' last 100 the trade itself is used. A side with no price does not clamp.
                Case FuturesPriceCalculationType.LastUpBidAsk
                    If Not lasttrade Is Nothing AndAlso _
                    Not lasttrade.LastTrade.IsEmpty AndAlso Not depth Is Nothing Then
                        If depth.DisplayBestOffer.Price.HasValue AndAlso lasttrade.LastTrade.Price > depth.DisplayBestOffer.Price Then
                            atmstrikecash = Price.ToCash(market, depth.DisplayBestOffer.Price)
                        ElseIf depth.DisplayBestBid.Price.HasValue AndAlso lasttrade.LastTrade.Price < depth.DisplayBestBid.Price Then
                            atmstrikecash = Price.ToCash(market, depth.DisplayBestBid.Price)
                        Else
                            atmstrikecash = Price.ToCash(market, lasttrade.LastTrade.Price)
                        End If
                    End If
                Case Else
                    atmstrikecash = Nothing
            End Select
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return atmstrikecash
    End Function

    ''' <summary>
    ''' With a null market the depth, settlement and trade stay Nothing, so every price method
    ''' returns Nothing.
    ''' </summary>
    Friend Function GetAtTheMoneyCash( _
    ByVal market As Market, _
    ByVal pricemethod As FuturesPriceCalculationType, _
    ByVal pricescope As FuturesPriceCalculationScopeType) As Nullable(Of Double)

        Dim atmcash As Nullable(Of Double) = Nothing
        Try
            Dim mdepth As MarketDepth = Nothing
            Dim msettle As MarketSettlement = Nothing
            Dim mtrade As MarketTrade = Nothing
            If Not market Is Nothing Then
                mdepth = market.Reference.GetDepth
                msettle = market.Reference.GetSettlement
                mtrade = market.Reference.GetTrade
            End If
            ' In FuturePrice scope, a user static price on the depth's market overrides the chosen
            ' price method; without one the method-based lookup below runs.
            If pricescope = FuturesPriceCalculationScopeType.FuturePrice AndAlso _
            Not mdepth Is Nothing AndAlso mdepth.Market.UserStaticPrice.HasValue Then
                atmcash = Price.ToCash(market, mdepth.Market.UserStaticPrice)
            End If
            If Not atmcash.HasValue Then atmcash = modOptions.GetAtTheMoneyCash(market, mdepth, msettle, mtrade, pricemethod)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return atmcash
    End Function

    ''' <summary>
    ''' Records which fit, adapt or ATM shift was applied; the descriptions are the short labels
    ''' shown to the user.
    ''' </summary>
    Public Enum FitAdaptTypeUsed
        <Description("")>
        Undefined

        <Description("Fit EM")>
        FitElectronicMarket

        <Description("Fit Settle")>
        FitSettle

        <Description("Adapt EM")>
        AdaptElectronicMarket

        <Description("Adapt Settle")>
        AdaptSettle

        <Description("Shift ATM")>
        ShiftATM
    End Enum

    ''' <summary>
    ''' The truth table before inversion: joining on the bid gives Sell, joining on the offer gives
    ''' Buy. Without join, the bid gives Buy and the offer gives Sell. A right click then swaps the
    ''' result, so a right click on the bid without join gives Sell.
    ''' </summary>
    Public Function GetBuySell(ByVal bid As Boolean, ByVal rightclick As Boolean, ByVal join As Boolean) As BuySell
        Dim buysell As BuySell = BuySell.Buy
        If (bid AndAlso join) OrElse (Not join AndAlso Not bid) Then
            buysell = BuySell.Sell
        End If
        If rightclick Then
            If buysell = BuySell.Buy Then
                buysell = BuySell.Sell
            ElseIf buysell = BuySell.Sell Then
                buysell = BuySell.Buy
            End If
        End If
        Return buysell
    End Function

    ''' <summary>
    ''' Looks the market up by id in the host's market data. A null result or any exception returns
    ''' Nothing. The FuturePrice scope lets a user static price win over the contract's
    ''' ATMPriceMethod.
    ''' </summary>
    Public Function GetAtTheMoneyCash(ByVal marketid As String) As Nullable(Of Double)
        Dim atmcash As Nullable(Of Double) = Nothing
        Try
            Dim market As Market = GlobalCore.Host.MarketData.Markets(marketid)
            If Not market Is Nothing Then
                Dim atmpricemethod As FuturesPriceCalculationType = market.Contract.UserData.ATMPriceMethod
                atmcash = GetAtTheMoneyCash(market, atmpricemethod, FuturesPriceCalculationScopeType.FuturePrice)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return atmcash
    End Function
    ''' <summary>
    ''' Same as the id overload but for a market already in hand.
    ''' </summary>
    Public Function GetAtTheMoneyCash(ByVal market As Market) As Nullable(Of Double)
        Dim atmcash As Nullable(Of Double) = Nothing
        Try
            If Not market Is Nothing Then
                Dim atmpricemethod As FuturesPriceCalculationType = market.Contract.UserData.ATMPriceMethod
                atmcash = GetAtTheMoneyCash(market, atmpricemethod, FuturesPriceCalculationScopeType.FuturePrice)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return atmcash
    End Function

    ''' <summary>
    ''' A buy violates when its limit is above theo plus slippage, and a sell when its limit is
    ''' below theo minus slippage. Both tests are strict. With theo 5.00 and slippage 0.10, a buy at
    ''' 5.15 returns True, while a buy at 5.10 returns False.
    ''' </summary>
    Public Function TryGetTradeThruTheoViolation(ByVal buysell As BuySell, ByVal limittickscash As Nullable(Of Double), ByVal theocash As Nullable(Of Double), ByVal slippeagecash As Nullable(Of Double)) As Boolean
        Dim theopriceondirectwrongside As Boolean = False
        Dim firetickthru As Nullable(Of Boolean) = buysell <> 0 AndAlso _
        limittickscash.HasValue AndAlso theocash.HasValue AndAlso slippeagecash.HasValue AndAlso _
        buysell = BuySell.Buy AndAlso _
        limittickscash > theocash + slippeagecash
        ' Any null input makes this comparison Nothing, and Nothing counts as false in the If
        ' below, so missing values never report a violation.
        Dim firetickthruofferside As Nullable(Of Boolean) = buysell = BuySell.Sell AndAlso _
        limittickscash < theocash - slippeagecash
        If firetickthru OrElse firetickthruofferside Then theopriceondirectwrongside = True
        Return theopriceondirectwrongside
    End Function

    ''' <summary>
    ''' The period over which a standard deviation is scaled; DTE uses days to expiry instead of a
    ''' fixed calendar period.
    ''' </summary>
    Public Enum StdDevTimeType
        <Description("")>
        Undefined

        <Description("Daily")>
        Daily

        <Description("Weekly")>
        Weekly

        <Description("Monthly")>
        Monthly

        <Description("Quarterly")>
        Quarterly

        <Description("Bi-Annually")>
        BiAnnually

        <Description("Annually")>
        Annually

        <Description("DTE")>
        DTE
    End Enum

    Public Enum MonthSelectionType
        <Description("Pull Down")>
        PullDown

        <Description("Tab Strip")>
        TabStrip
    End Enum

    ''' <summary>
    ''' What the volatility graph shows in general; Undefined displays as "(none)".
    ''' </summary>
    Public Enum ShowOnVolatilityGraphGeneralType
        <Description("(none)")>
        Undefined


        <Description("Skew and Points")>
        SkewAndPoints

        <Description("Skew Only")>
        SkewOnly

        <Description("Points Only")>
        PointsOnly
    End Enum

    ''' <summary>
    ''' What the graph shows for the current market; the member that shows skew, fair value and
    ''' market is labelled "All".
    ''' </summary>
    Public Enum ShowOnVolatilityGraphCurrentMarketType
        <Description("(none)")>
        Undefined


        <Description("All")>
        SkewFairValueAndMarket

        <Description("Skew and Fair Value")>
        SkewAndFairValue

        <Description("Skew and Market")>
        SkewAndMarket

        <Description("Fair Value Only")>
        FairValueOnly

        <Description("Market Only")>
        MarketOnly

        <Description("Skew Only")>
        SkewOnly
    End Enum

    Public Enum HeatMapEdgeMethodType
        <Description("")>
        Undefined

        <Description("Volatility")>
        Volatility

        <Description("Volatility by Side")>
        VolatilityBySide

        <Description("Ticks")>
        Ticks

        <Description("Ticks By Side")>
        TicksBySide

    End Enum

    ''' <summary>
    ''' Values are powers of two so several changes combine in one value with Or and are tested with
    ''' And. For example, Model Or Series is 3, and (3 And Series) is nonzero. Any new member needs
    ''' the next unused bit, 1024.
    ''' </summary>
    <Flags()>
    Public Enum SeriesChange
        <Description("None")>
        None = 0

        <Description("Model")>
        Model = 1

        <Description("Series")>
        Series = 2

        <Description("Volatility Month")>
        Profile = 4

        <Description("Volatility Month Removed")>
        ProfileRemoved = 8

        <Description("Volatility Month Added")>
        ProfileAdded = 16

        <Description("Volatility Advanced")>
        Advanced = 32

        <Description("Volatility Click Trading")>
        ClickTrading = 64

        <Description("Volatility Futures")>
        Futures = 128

        <Description("Volatility Heat Map")>
        HeatMap = 256

        <Description("Profile Skew")>
        ProfileSkew = 512
    End Enum

    ''' <summary>
    ''' Why a series or month cannot be used; each description names the condition shown to the
    ''' user.
    ''' </summary>
    Public Enum DisqualifyingReason
        <Description("None")>
        None

        <Description("Configure Month Vols")>
        ConfigureMonth

        <Description("No Trade Series")>
        NoTradeSeries

        <Description("No Futures")>
        NoFutures

    End Enum

    Public Enum DiasableFuturesFeedType
        <Description("none")>
        Undefined

        <Description("Disable Live Future")>
        DisableLive

        <Description("Disable Static Future")>
        DisableStatic
    End Enum

    ''' <summary>
    ''' The four slide-and-volatility corners for a worst-case shock; Undefined has an empty label.
    ''' </summary>
    Public Enum WorstCastShockImpactLocation
        <Description("")>
        Undefined

        <Description("Slide down Vol down")>
        SlideDownVolDown

        <Description("Slide down Vol up")>
        SlideDownVolUp

        <Description("Slide up Vol down")>
        SlideUpVolDown

        <Description("Slide up Vol up")>
        SlideUpVolUp
    End Enum

    ''' <summary>
    ''' Header label length for the sheet; Short and Long are bracketed because they are VB
    ''' keywords.
    ''' </summary>
    Public Enum SheetHeadersDescriptionType
        <Description("(none)")>
        Undefined

        <Description("Short")>
        [Short]

        <Description("Medium")>
        Medium

        <Description("Long")>
        [Long]
    End Enum

    ''' <summary>
    ''' Fields the fast filter can sort by. The descriptions give the column labels, so TTV displays
    ''' as "Total Traded Volume" and LastorRFQTime simply as "Time".
    ''' </summary>
    Public Enum FastFilterSortType
        <Description("Click to edit...")>
        Undefined

        <Description("Bid Volume")>
        BidVolume

        <Description("Offer Volume")>
        OfferVolume

        <Description("Last Trade Volume")>
        LastTradeVolume

        <Description("Total Traded Volume")>
        TTV

        <Description("Total Trade Count")>
        TTC

        <Description("AverageVolumePerTrade")>
        AverageVolumePerTrade

        ActivityLevel

        <Description("Delta")>
        Delta

        <Description("Weighted Delta")>
        WeightedDelta

        <Description("Vega $")>
        VegaDollars

        <Description("OEV")>
        OEV

        <Description("Gamma")>
        Gamma

        <Description("OEG")>
        OEG

        <Description("Theta $")>
        ThetaDollars

        <Description("OET")>
        OET

        <Description("Net Edge $")>
        NetEdgeDollars

        <Description("Bid Edge")>
        BidEdge

        <Description("Offer Edge")>
        OfferEdge

        <Description("T4 Template")>
        T4Template

        <Description("Exchange Template")>
        ExchangeTemplate

        <Description("Last Trade Time")>
        LastTradeTime

        <Description("Time")>
        LastorRFQTime

        <Description("DTE")>
        DTE
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so a zero value matches no member and GetOperatorSymbol returns its
    ''' numeric text.
    ''' </summary>
    Public Enum FastFilterOperator
        Between = 1
        Excluding
        EqualTo
        NotEqualTo
        GreaterThan
        LessThan
        GreaterThanOrEqualTo
        LessThanOrEqualTo
    End Enum

    Public Enum OptionSheetLayoutType
        <Description("")>
        Undefined

        <Description("Vertical")>
        Vertical

        <Description("Horizontal")>
        Horizontal
    End Enum

    ''' <summary>
    ''' items used for display cells
    ''' </summary>
    Public Enum OptionSheetCellItemDisplayType
        ''' <summary>
        ''' Members fall into numeric blocks: general cells from 1 to 27, bid/offer cells from 201,
        ''' analytics from 300 and inventory from 400. Inserting a member inside a block shifts the
        ''' implicit values of every later member in that block, while the explicit block starts
        ''' keep other blocks fixed.
        ''' </summary>
        Undefined = 0

        ModelOutput = 1
        AtTheMoney
        Straddle
        NetChange

        Month
        Strike
        Strike2
        Seperator


        LastTradedPrice
        LastTradedTotalVolume
        LastPriceOverTheo
        LastDiffOverTheo
        LastDiffUnderTheo
        LastPriceUnderTheo

        TTV
        OpenInterest
        OpenInterestNetChange
        WorkingOrders

        SettlementPrice
        SettleLessTheoOverTheo
        SettleLessTheoUnderTheo

        TheoAtSettle
        VolAtSettle
        SettleLessTheoAtSettleOverTheoAtSettle
        SettleLessTheoAtSettleUnderTheoAtSettle

        SettleVol
        SettleVolLessVolAtSettle

        'bid/ask side
        BidPrice = 201
        OfferPrice
        BidEdge
        OfferEdge
        BidVolume
        OfferVolume
        BidVolatility
        OfferVolatility

        SlopePremium = 300
        OEV
        OEG
        OET
        ThetaGammaBE
        ThetaVegaBE
        ThetaVegaCashBE
        StrikeDistancePercentage
        StrikeStDevDTE
        StrikeStDev
        StrikeRent

        InventoryCallPut = 400
        InventoryNet
    End Enum


    ''' <summary>
    ''' Unlike VB's lifted +, which yields Nothing if either side is Nothing, a single missing value
    ''' is treated as zero. So (2, Nothing) gives 2, (2, 3) gives 5, and only (Nothing, Nothing)
    ''' gives Nothing.
    ''' </summary>
    Public Function SumNullable(ByVal value1 As Nullable(Of Double), ByVal value2 As Nullable(Of Double)) As Nullable(Of Double)
        If value1.HasValue AndAlso value2.HasValue Then
            Return value1.Value + value2.Value
        ElseIf value1.HasValue Then
            Return value1.Value
        ElseIf value2.HasValue Then
            Return value2.Value
        Else
            Return Nothing
        End If
    End Function

End Module
