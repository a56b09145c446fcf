Imports System.Threading
Imports DALLEDEX
Imports Xunit

''' <summary>
''' 008 (core DALLEDEX assembly): the batch delivery queues, the variable price-tick tables, the
''' prop-firm rule bundle and the Price conversions the other parts call.
''' </summary>
Public Class CoreTests

    ''' <summary>A market for the Price conversions: the values a Market hands to Price.</summary>
    Private Class TestMarket
        Implements Price.IMarketConversion

        ''' <summary>
        ''' The defaults give a market with two decimals, a 0.25 tick and 50 a point; these numbers
        ''' drive the expected display text and cash values in the Price tests below.
        ''' </summary>
        Public Property Decimals As Integer = 2 Implements Price.IMarketConversion.Decimals
        Public Property MinPriceIncrement As Price = New Price(0.25D) Implements Price.IMarketConversion.MinPriceIncrement
        Public Property PointValue As Decimal = 50D Implements Price.IMarketConversion.PointValue
        Public Property PriceCode As String = "" Implements Price.IMarketConversion.PriceCode
        ''' <summary>
        ''' VPT stays Nothing unless a test sets it, so the flat MinPriceIncrement alone sets the
        ''' ticks; the banded tests assign one here.
        ''' </summary>
        Public Property VPT As VPT Implements Price.IMarketConversion.VPT
        Public Property ClearingDecimals As Integer = 2 Implements Price.IMarketConversion.ClearingDecimals
        Public Property RealDecimals As Integer = 2 Implements Price.IMarketConversion.RealDecimals
        Public ReadOnly Property MarketID As String = "XCME_ES_Z26" Implements Price.IMarketConversion.MarketID
        ''' <summary>
        ''' MinCabPrice is Nothing by default, which is why a 0.05 price is invalid for a plain
        ''' TestMarket.
        ''' </summary>
        Public Property MinCabPrice As Price? Implements Price.IMarketConversion.MinCabPrice
        ''' <summary>
        ''' No test here sets the yield properties, so they keep their zero defaults.
        ''' </summary>
        Public Property YieldBasis As Integer Implements Price.IMarketConversion.YieldBasis
        Public Property YieldParValue As Double Implements Price.IMarketConversion.YieldParValue
        Public Property YieldPaymentsPerYear As Double Implements Price.IMarketConversion.YieldPaymentsPerYear
        Public Property YieldRate As Double Implements Price.IMarketConversion.YieldRate
        Public Property YieldRedemption As Double Implements Price.IMarketConversion.YieldRedemption
        Public Property YieldValueDenominator As Integer Implements Price.IMarketConversion.YieldValueDenominator
        Public Property YieldYears As Integer Implements Price.IMarketConversion.YieldYears
    End Class

    ''' <summary>
    ''' Shorthand that keeps the many Price literals in the assertions short.
    ''' </summary>
    Private Shared Function P(value As Decimal) As Price
        Return New Price(value)
    End Function

#Region " Event queues "

    <Fact>
    Public Sub EventQueueThread_DeliversItemsInOrderOnItsOwnThread()
        ' The callback runs on the queue's thread, so these lists are shared across threads and
        ' every access in the callback is under SyncLock loReceived.
        Dim loReceived As New List(Of Integer)
        Dim loThreads As New HashSet(Of Integer)
        Dim loDone As New ManualResetEventSlim(False)
        ' Items can arrive in batches, so AddRange keeps their arrival order within each call.
        Dim loQueue As New DALLEDEX.EventQueueThread(Of Integer)("CoreTests",
            Sub(items)
                SyncLock loReceived
                    loReceived.AddRange(items)
                    loThreads.Add(Thread.CurrentThread.ManagedThreadId)
                    ' The count reaches 200 only after the 100 single items and the 100-item range
                    ' have all been delivered.
                    If loReceived.Count = 200 Then loDone.Set()
                End SyncLock
            End Sub)
        Try
            For i As Integer = 0 To 99
                loQueue.Enqueue(i)
            Next
            ' The range goes in after the singles, so the expected sequence is 0 to 199 with no
            ' break between the two ways of enqueuing.
            loQueue.EnqueueRange(Enumerable.Range(100, 100))
            ' The 5000 ms limit makes a stalled queue fail the test instead of hanging it.
            Assert.True(loDone.Wait(5000), "the queue did not deliver all 200 items")
        Finally
            ' The delivery thread is joined even when the wait fails, so it never outlives the
            ' test.
            loQueue.JoinAndDispose()
        End Try

        Assert.Equal(Enumerable.Range(0, 200), loReceived)
        ' Every batch came from the same thread, and it is not the test's own thread.
        Assert.Single(loThreads)
        Assert.DoesNotContain(Thread.CurrentThread.ManagedThreadId, loThreads)
    End Sub

    <Fact>
    Public Sub EventQueueLockFreeThread_JoinAndDisposeDeliversWhatIsQueued()
        Dim loReceived As New List(Of Object)
        Dim loGate As New ManualResetEventSlim(False)
        Dim loQueue As New EventQueueLockFreeThread("CoreTests",
            Sub(items As ICollection)
                ' The gate holds the queue's thread inside the first delivery until the test
                ' releases it.
                loGate.Wait(5000)
                SyncLock loReceived
                    For Each o As Object In items
                        loReceived.Add(o)
                    Next
                End SyncLock
            End Sub)
        ' The first item blocks the thread in the callback, so the rest are still queued when
        ' JoinAndDispose starts; it must hand them over before the thread ends.
        loQueue.Enqueue("a")
        ' The pause gives the thread time to take "a" and block before "b" and "c" are queued; on
        ' a slow machine the three may arrive in one batch, and the expected order is the same
        ' either way.
        Thread.Sleep(100)
        loQueue.EnqueueRange(New Object() {"b", "c"})
        ' The gate is released before JoinAndDispose, otherwise the join would wait up to the
        ' callback's own 5000 ms timeout.
        loGate.Set()
        loQueue.JoinAndDispose()

        Assert.Equal(New Object() {"a", "b", "c"}, loReceived)
    End Sub

#End Region

#Region " VPT "

    <Fact>
    Public Sub VPT_GivesTheTickOfEachBand()
        ' 0.25 up to 10, 0.5 above 10, 1 above 20.
        Dim loVPT As New VPT("0.25;P>10=0.5;P>20=1", "M", Nothing, P(0.25D))

        Assert.True(loVPT.IsValid)
        Assert.Equal(P(0.25D), loVPT.GetIncrementForPrice(P(5D)))
        ' A price of exactly 10 stays in the 0.25 band, because the band condition is strictly
        ' greater than 10.
        Assert.Equal(P(0.25D), loVPT.GetIncrementForPrice(P(10D)))
        Assert.Equal(P(0.5D), loVPT.GetIncrementForPrice(P(11D)))
        Assert.Equal(P(1D), loVPT.GetIncrementForPrice(P(25D)))

        ' Increments count up through the bands: 9.75/0.25 = 39; 12 gives 40 below 10 plus 2/0.5 =
        ' 4, so 44; 25 gives 40 + 20 + 5 = 65.
        Assert.Equal(39D, loVPT.PriceToIncrements(P(9.75D)))
        Assert.Equal(44D, loVPT.PriceToIncrements(P(12D)))
        Assert.Equal(60D + 5D, loVPT.PriceToIncrements(P(25D)))
        Assert.Equal(P(25D), loVPT.IncrementsToPrice(65D))
        ' 9.75 is increment 39; adding 2 gives 41, which is one 0.5 step past 10, so the result is
        ' 10.5.
        Assert.Equal(P(10.5D), loVPT.AddNums(P(9.75D), 2D))
        ' Increment 45 lies between 40 (price 10) and 60 (price 20), so it falls in the 0.5 band.
        Assert.Equal(P(0.5D), loVPT.GetIncrementForIncrements(45D))

        ' In the 0.5 band, prices step from 10 in halves, so 11.5 is on a tick and 11.25 is not.
        Assert.True(loVPT.IsIncrmentalPrice(P(11.5D)))
        Assert.False(loVPT.IsIncrmentalPrice(P(11.25D)))
    End Sub

    <Fact>
    Public Sub VPT_MinCabAddsItsBandBelowTheFirstTick()
        ' With no spec, the cabinet price becomes increment 1 below the 0.25 ticks: increment 1 is
        ' 0.05, 2 is 0.25 and 3 is 0.5.
        Dim loVPT As New VPT("", "M", P(0.05D), P(0.25D))

        Assert.Equal(P(0.05D), loVPT.IncrementsToPrice(1D))
        Assert.Equal(P(0.25D), loVPT.IncrementsToPrice(2D))
        Assert.Equal(P(0.5D), loVPT.IncrementsToPrice(3D))
        Assert.Equal(P(0.05D), loVPT.GetIncrementForPrice(P(0.03D)))
    End Sub

    <Fact>
    Public Sub VPT_BadSpecFallsBackToWholeTicks()
        ' The unparsable band bound makes the whole table invalid.
        Dim loVPT As New VPT("0.25;P>abc=0.5", "M", Nothing, P(0.25D))

        Assert.False(loVPT.IsValid)
        ' The invalid table uses whole ticks of 1, not the 0.25 written in the spec.
        Assert.Equal(P(1D), loVPT.GetIncrementForPrice(P(7D)))
        ' Spec keeps the text as given, even when it can't be parsed.
        Assert.Equal("0.25;P>abc=0.5", loVPT.Spec)
        ' Specs that differ only in letter case still count as different.
        Assert.True(VPT.IsDifferent(loVPT, New VPT("0.25;p>abc=0.5", "M", Nothing, P(0.25D))))
    End Sub

#End Region

#Region " Prop-firm rules "

    ''' <summary>
    ''' Params is spliced in unquoted, so callers pass JSON text (an object, or other JSON for the
    ''' malformed cases).
    ''' </summary>
    Private Shared Function Rule(type As String, index As Integer, params As String) As String
        Return "{""Type"":""" & type & """,""RuleIndex"":" & index & ",""Enabled"":true,""Params"":" & params & "}"
    End Function

    Private Shared Function Bundle(ParamArray rules() As String) As PropFirmRules
        Dim loRules As PropFirmRules = Nothing
        Dim lsError As String = Nothing
        ' TryParse must succeed here; lsError becomes the failure message. Rule-level errors are
        ' left for Validate to report.
        Assert.True(PropFirmRules.TryParse("{""SchemaVersion"":1,""Epoch"":1,""Rules"":[" & String.Join(",", rules) & "]}", loRules, lsError), lsError)
        Return loRules
    End Function

    <Fact>
    Public Sub PropFirmRules_ReadFromJsonAndValid()
        Dim loRules As PropFirmRules = Bundle(Rule("TrailingDrawdown", 0, "{""DrawdownPercent"":5,""Variant"":""EndOfDay""}"))

        Assert.Empty(loRules.Validate())
        Assert.True(loRules.HasEnabledRules)
        Dim loParams As TrailingDrawdownParams = loRules.Rules(0).GetParams(Of TrailingDrawdownParams)()
        Assert.Equal(PropFirmDrawdownVariant.EndOfDay, loParams.Variant)
        ' 5 percent of a 50,000 balance gives a 2,500 drawdown.
        Assert.Equal(2500D, loParams.EffectiveDrawdown(50000D))
        ' The invariant text round-trips to a bundle that compares equal to the one it came from.
        Assert.Equal(loRules, PropFirmRules.FromInvariant(PropFirmRules.ToInvariant(loRules)))
    End Sub

    ''' <summary>
    ''' Each case gives bad drawdown params and a fragment that some Validate message must contain:
    ''' both or neither of amount and percent, a percent over 100, a negative amount, and a
    ''' non-numeric amount.
    ''' </summary>
    <Theory>
    <InlineData("{""DrawdownAmount"":1000,""DrawdownPercent"":5}", "Exactly one")>
    <InlineData("{}", "Exactly one")>
    <InlineData("{""DrawdownPercent"":150}", "at most 100")>
    <InlineData("{""DrawdownAmount"":-5}", "greater than 0")>
    <InlineData("{""DrawdownAmount"":""lots""}", "malformed")>
    Public Sub PropFirmRules_RejectsBadDrawdownParams(params As String, expected As String)
        Dim loErrors As List(Of String) = Bundle(Rule("TrailingDrawdown", 0, params)).Validate()

        Assert.Contains(loErrors, Function(e) e.Contains(expected))
    End Sub

    <Fact>
    Public Sub PropFirmRules_RejectsDuplicateAndUnknownRules()
        ' The first two rules share type and RuleIndex 0, so they yield one duplicate error; the
        ' lowercase type is not matched to TrailingDrawdown and is reported as unknown, for two
        ' errors in all.
        Dim loErrors As List(Of String) = Bundle(Rule("TrailingDrawdown", 0, "{""DrawdownAmount"":1000}"),
                                                 Rule("TrailingDrawdown", 0, "{""DrawdownAmount"":2000}"),
                                                 Rule("trailingdrawdown", 1, "{""DrawdownAmount"":2000}")).Validate()

        Assert.Equal(2, loErrors.Count)
        Assert.Contains("Rule 'TrailingDrawdown' RuleIndex 0 is duplicated.", loErrors)
        Assert.Contains("Rule type 'trailingdrawdown' is not recognized.", loErrors)
    End Sub

    <Fact>
    Public Sub PropFirmRules_MalformedJsonIsNotParsed()
        Dim loRules As PropFirmRules = Nothing
        Dim lsError As String = Nothing

        ' Truncated JSON fails and leaves a non-empty error message.
        Assert.False(PropFirmRules.TryParse("{""Rules"":[", loRules, lsError))
        Assert.NotEqual("", lsError)
        ' Whitespace-only text counts as success with no bundle at all.
        Assert.True(PropFirmRules.TryParse("  ", loRules, lsError))
        Assert.Null(loRules)
    End Sub

#End Region

#Region " Price "

    <Fact>
    Public Sub Price_ArithmeticAndComparison()
        Dim a As Price = P(4500.25D)
        Dim b As Price = P(0.25D)

        Assert.Equal(P(4500.5D), a + b)
        Assert.Equal(P(4500D), a - b)
        Assert.Equal(P(1D), b * 4)
        ' Integer division counts whole ticks: 4500.25 / 0.25 = 18001.
        Assert.Equal(18001D, a \ b)
        ' 10.3 minus 41 ticks (10.25) leaves 0.05.
        Assert.Equal(P(0.05D), P(10.3D) Mod b)
        Assert.True(a > b AndAlso b < a AndAlso a <> b)
        ' Price widens implicitly to Decimal.
        Dim ldValue As Decimal = a
        Assert.Equal(4500.25D, ldValue)
        ' The midpoint is not rounded to a tick: halfway between 4500.25 and 4500.5 is 4500.375.
        Assert.Equal(P(4500.375D), Price.Midpoint(a, P(4500.5D)))
        ' A missing operand gives Nothing, not an exception.
        Assert.Null(Price.Midpoint(a, Nothing))
        Assert.Equal(P(-3D), Price.FromInvariant("-3"))
        ' Text that can't be parsed gives Nothing rather than throwing.
        Assert.Null(Price.FromInvariant("3,5x"))
        ' The test expects 1.5 to show the same text whether it is written directly or reached by
        ' multiplication.
        Assert.Equal(P(1.5D).ToString(), (P(0.75D) * 2).ToString())
    End Sub

    <Fact>
    Public Sub Price_DisplayAndCashFollowTheMarket()
        Dim loMarket As New TestMarket

        ' Decimals = 2 pads the display to two places.
        Assert.Equal("4500.50", Price.ToDisplay(loMarket, P(4500.5D)))
        Assert.Equal("", Price.ToDisplay(loMarket, CType(Nothing, Price?)))
        Assert.Equal("+1.25", Price.ToDisplay(loMarket, P(1.25D), PriceDisplayOption.ShowSign))
        Assert.Equal(P(4500.5D), Price.FromDisplay(loMarket, "4500.50"))

        ' A point is worth PointValue: 12.50 a tick at 0.25 and 50.
        Assert.Equal(225025D, Price.ToCash(loMarket, P(4500.5D)))
        ' Cash is price times PointValue: 4500.5 × 50 = 225025; FromCash divides it back.
        Assert.Equal(P(4500.5D), Price.FromCash(loMarket, 225025D))
        ' Three 0.25 ticks are 0.75 points, and 0.75 × 50 = 37.5.
        Assert.Equal(37.5D, Price.IncrementsToCash(loMarket, 3D))
        ' The tick scaled by 10^Decimals: 0.25 × 100 = 25.
        Assert.Equal(25D, Price.MinPriceIncrementToNumerator(loMarket.MinPriceIncrement, loMarket.Decimals))
    End Sub

    <Fact>
    Public Sub Price_ThirtySecondsDisplayReadsBack()
        ' Half 32nds: 110 and 16.5/32 shows as 110'165.
        Dim loMarket As New TestMarket With {.PriceCode = "H", .MinPriceIncrement = P(1D / 64D), .Decimals = 6, .PointValue = 1000D}

        ' 110.515625 is 110 + 33/64, which is 16.5 thirty-seconds, shown as three digits after the
        ' apostrophe.
        Assert.Equal("110'165", Price.ToDisplay(loMarket, P(110.515625D)))
        ' A whole price still shows all three fraction digits.
        Assert.Equal("110'000", Price.ToDisplay(loMarket, P(110D)))
        Assert.Equal(P(110.515625D), Price.FromDisplay(loMarket, "110'165"))
        ' A display string that doesn't read back as a price gives Nothing.
        Assert.Null(Price.FromDisplay(loMarket, "110'32"))
    End Sub

    <Fact>
    Public Sub Price_TicksAndRoundingUseTheVPT()
        Dim loFlat As New TestMarket
        ' With no VPT, each increment is the flat 0.25, so 2 ticks add 0.5.
        Assert.Equal(P(4500.75D), P(4500.25D).AddIncrements(loFlat, 2D))
        Assert.Equal(P(4500D), P(4500.1D).RoundDown(loFlat))
        Assert.Equal(P(4500.25D), P(4500.1D).RoundUp(loFlat))
        ' 4500.13 is 0.13 above 4500 and 0.12 below 4500.25, so it rounds up.
        Assert.Equal(P(4500.25D), P(4500.13D).RoundToNearest(loFlat))
        ' Negative prices round by distance too: -0.2 is nearer -0.25 than 0.
        Assert.Equal(P(-0.25D), P(-0.2D).RoundToNearest(loFlat))
        Assert.Equal(P(0.25D), P(0.1D).RoundAwayFromZero(loFlat))
        Assert.Equal(P(-0.25D), P(-0.1D).RoundAwayFromZero(loFlat))
        ' A price already on a tick is left as it is by RoundAwayFromZero.
        Assert.Equal(P(-0.25D), P(-0.25D).RoundAwayFromZero(loFlat))

        Dim loBanded As New TestMarket With {.VPT = New VPT("0.25;P>10=0.5", "M", Nothing, P(0.25D))}
        ' Two ticks up from 9.75: first 0.25 to reach 10, then 0.5 to reach 10.5.
        Assert.Equal(P(10.5D), P(9.75D).AddIncrements(loBanded, 2D))
        ' Above 10 the ticks are 10.5 and 11, and 10.8 is nearer 11.
        Assert.Equal(P(11D), P(10.8D).RoundToNearest(loBanded))
        Assert.Equal(P(10.5D), P(10.7D).RoundDown(loBanded))
        ' The same 44 increments as the VPT test, now reached through the market.
        Assert.Equal(44D, P(12D).ToIncrements(loBanded))
        Assert.Equal(P(12D), Price.FromIncrements(loBanded, 44D))
        ' Two ticks up from 9.75 cross into the 0.5 band: 0.75 of price, 37.50 of cash.
        Assert.Equal(37.5D, Price.IncrementsToCash(loBanded, 2D, P(9.75D)))
    End Sub

    <Fact>
    Public Sub Price_ValidOnATickOrTheCabinetPrice()
        Dim loMarket As New TestMarket With {.MinCabPrice = P(0.05D)}
        ' 4500.75 is on a 0.25 tick; 4500.1 is not.
        Assert.True(P(4500.75D).IsValid(loMarket))
        Assert.False(P(4500.1D).IsValid(loMarket))
        ' The cabinet price is valid even though it is off the tick grid, but only for a market
        ' that sets it.
        Assert.True(P(0.05D).IsValid(loMarket))
        Assert.False(P(0.05D).IsValid(New TestMarket))
    End Sub

    <Fact>
    Public Sub PriceAndMarket_ShowsThePriceInItsMarket()
        ' With a market, the text follows its two decimals; with no market, the bare value is
        ' shown.
        Assert.Equal("12.50", New PriceAndMarket(New TestMarket, P(12.5D)).ToString())
        Assert.Equal("12.5", New PriceAndMarket(Nothing, P(12.5D)).ToString())
    End Sub

#End Region

#Region " Chart data "

    <Theory>
    <InlineData(ChartDataFormat.Text)>
    <InlineData(ChartDataFormat.Bin)>
    Public Sub ChartData_WrittenTradesReadBackAsOneMinuteBars(format As ChartDataFormat)
        Dim ldDate As New Date(2026, 12, 14)
        Dim loStream As New IO.MemoryStream
        ' The Using block closes the writer before the stream's bytes are read below.
        Using loWriter = ChartDataWriter.CreateChartDataWriter(loStream, ldDate, "XCME_ES|Z26", format, ChartDataType.Trade, ChartFormat.Options.All)
            ' The market mode is written at 08:00, before any trade, so it comes first in what is
            ' read back.
            loWriter.SaveMarketMode("XCME_ES|Z26", ldDate.AddHours(8).Ticks, MarketMode.Open)
            ' Each tuple is (seconds after 09:00, price, volume, side). Trades at 0, 20 and 50 s
            ' fall in the 09:00 bar and the one at 70 s in 09:01.
            For Each t In {(0, 4500.25D, 2, BidOffer.Bid), (20, 4501D, 3, BidOffer.Offer), (50, 4499.75D, 1, BidOffer.Bid), (70, 4500D, 5, BidOffer.Offer)}
                loWriter.SaveTrade("XCME_ES|Z26", ldDate.AddHours(9).AddSeconds(t.Item1).Ticks, t.Item3, P(t.Item2), 0, P(0.25D), 2, "", 12.5D, "", Nothing, False, t.Item4)
            Next
        End Using

        ' The reader gets no market ID; the MarketID checked below comes from the data itself.
        Dim loReader = ChartDataReader.GetChartDataReader(loStream.ToArray(), ldDate, "", format, ChartDataType.Trade)
        ' This converts the trade stream into one-minute bars.
        Dim loBars = loReader.GetConvertedReader(ChartDataType.OneMinuteBar, ChartDataFormat.Bin, ChartFormat.Options.All, Nothing)
        Dim loSeen As New List(Of String)
        While loBars.Read()
            ' Only bar and mode changes are recorded; any other change is skipped.
            Select Case loBars.Change
                Case ChartDataChange.TradeBar
                    loSeen.Add(String.Format("{0:HH:mm} {1}/{2}/{3}/{4} v{5} b{6} o{7} n{8}", loBars.BarStartTime, loBars.BarOpenPrice, loBars.BarHighPrice,
                                             loBars.BarLowPrice, loBars.BarClosePrice, loBars.BarVolume, loBars.BarBidVolume, loBars.BarOfferVolume, loBars.BarTradeCount))
                Case ChartDataChange.Mode
                    loSeen.Add("Mode " & loBars.Mode.ToString())
            End Select
        End While

        Assert.Equal("XCME_ES|Z26", loBars.MarketID)
        Assert.Equal(P(0.25D), loBars.MinPriceIncrement)
        ' 09:00 bar: open 4500.25, high 4501, low and close 4499.75, volume 2+3+1 = 6, bid volume
        ' 2+1 = 3, offer volume 3, 3 trades. 09:01 bar: the single 5-lot offer trade at 4500.
        Assert.Equal(New String() {"Mode Open", "09:00 4500.25/4501/4499.75/4499.75 v6 b3 o3 n3", "09:01 4500/4500/4500/4500 v5 b0 o5 n1"}, loSeen)
    End Sub

    <Fact>
    Public Sub ChartFormat_SafeIdsKeepFileNameSeparatorsOut()
        ' The safe form must drop "-" and spaces yet map back to exactly the original ID.
        Dim lsSafe As String = ChartFormat.MarketIDToSafe("XCME_C ES-(Z26)")

        Assert.DoesNotContain("-", lsSafe)
        Assert.DoesNotContain(" ", lsSafe)
        Assert.Equal("XCME_C ES-(Z26)", ChartFormat.SafeToMarketID(lsSafe))
    End Sub

    ''' <summary>
    ''' A saved attribute reads back as the program's files read it: an enum straight from the text (as
    ''' GroupMember's member type), or parsed.
    ''' </summary>
    <Fact>
    Public Sub XMLUtil_AnEnumSavedAsAnAttributeReadsBackStraightAndParsed()
        Dim loDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlElement = loDoc.CreateElement("M")
        XMLUtil.SaveAttribute(loNode, "MT", BuySell.Sell)
        ' The implicit String-to-BuySell conversion goes through the enum's underlying number, so
        ' this read works only if the attribute holds numeric text; Enum.Parse below would also
        ' accept a name.
        Dim leStraight As BuySell = XMLUtil.GetAttribute(loNode, "MT", "0")
        Assert.Equal(BuySell.Sell, leStraight)
        Assert.Equal(BuySell.Sell, [Enum].Parse(GetType(BuySell), XMLUtil.GetAttribute(loNode, "MT", "")))
    End Sub

#End Region

End Class
