' Builds a trade-by-trade report and win/loss statistics for one position by netting its fills
' against opposite open trades, oldest first. PositionReport keeps a sequential list of every
' trade report, one open list per side, and twelve Stats buckets (total, long and short, each
' split into all, winning, breakeven and losing). InitReport clears all of these and replays the
' position's fills in time order under the host's write lock. Each later OrderFill event feeds a
' single fill into the same ProcessFill path and raises update events. PositionReportDisplay turns
' the buckets and the Position into totals, percentages, ratios and durations, computed afresh on
' every read.
Imports T4Definitions
Public Class PositionReport
    ''' <summary>
    ''' Raised only in realtime mode: once after a realtime InitReport (order removal), and once per
    ''' UpdateStats call during a live fill, so one fill can raise it several times.
    ''' </summary>
    Public Event PositionReportUpdate(ByVal poPositionReport As PositionReport)
    ''' <summary>
    ''' Raised for each trade report that a live fill creates, aggregates or closes; a replay inside
    ''' InitReport never raises it.
    ''' </summary>
    Public Event TradeReportUpdate(ByVal poPositionReport As PositionReport, ByVal poTradeReport As TradeReport)

    Private moHost As Host
    Private moDisplay As PositionReportDisplay

    Private WithEvents moPosition As Position
    ''' <summary>
    ''' Holds every trade report in the order it was created, including the closure reports that are
    ''' split off partially closed trades.
    ''' </summary>
    Private moTradeReports As TradeReportList             ' sequential list of trade reports for netting report
    ''' <summary>
    ''' Long reports that still have open volume, oldest at index 0; closing fills always net
    ''' against index 0, so matching is first in, first out.
    ''' </summary>
    Private moOpenLongTrades As TradeReportList
    Private moOpenShortTrades As TradeReportList
    ''' <summary>
    ''' Every report passed to UpdateStats lands in TotalTrades, in exactly one of LongTrades or
    ''' ShortTrades, and in one outcome bucket per group, so TotalTrades.NumTrades equals the sum of
    ''' the three Total outcome buckets.
    ''' </summary>
    Public ReadOnly TotalTrades As Stats
    Public ReadOnly TotalWinningTrades As Stats
    Public ReadOnly TotalBreakevenTrades As Stats
    Public ReadOnly TotalLosingTrades As Stats
    Public ReadOnly LongTrades As Stats
    Public ReadOnly LongWinningTrades As Stats
    Public ReadOnly LongBreakevenTrades As Stats
    Public ReadOnly LongLosingTrades As Stats
    Public ReadOnly ShortTrades As Stats
    Public ReadOnly ShortWinningTrades As Stats
    Public ReadOnly ShortBreakevenTrades As Stats
    Public ReadOnly ShortLosingTrades As Stats

    Private startupTime As Date = Now()
    Public ReadOnly Property Position As Position
        Get
            Return moPosition
        End Get
    End Property

    ''' <summary>
    ''' Returns the internal list itself, which InitReport clears and refills on every rebuild.
    ''' </summary>
    Public ReadOnly Property TradeReports As TradeReportList
        Get
            Return moTradeReports
        End Get
    End Property

    Public ReadOnly Property Display As PositionReportDisplay
        Get
            Return moDisplay
        End Get
    End Property

    ''' <summary>
    ''' The Stats buckets and the lists must exist before InitReport runs, because it clears them
    ''' first; the display is created last, once the report is populated.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, ByVal poPosition As Position)

        moHost = poHost
        moPosition = poPosition

        ' Create statistics
        TotalTrades = New Stats(moPosition.Market)
        TotalWinningTrades = New Stats(moPosition.Market)
        TotalBreakevenTrades = New Stats(moPosition.Market)
        TotalLosingTrades = New Stats(moPosition.Market)
        LongTrades = New Stats(moPosition.Market)
        LongWinningTrades = New Stats(moPosition.Market)
        LongBreakevenTrades = New Stats(moPosition.Market)
        LongLosingTrades = New Stats(moPosition.Market)
        ShortTrades = New Stats(moPosition.Market)
        ShortWinningTrades = New Stats(moPosition.Market)
        ShortBreakevenTrades = New Stats(moPosition.Market)
        ShortLosingTrades = New Stats(moPosition.Market)

        ' Create trade lists
        moTradeReports = New TradeReportList(moHost)
        moOpenLongTrades = New TradeReportList(moHost)
        moOpenShortTrades = New TradeReportList(moHost)

        ' Initialize report
        InitReport()

        'setup the display
        moDisplay = New PositionReportDisplay(moHost, Me)
    End Sub

    ''' <summary>
    ''' Rebuilds the whole report from the position's current orders. ProcessFill is always called
    ''' with False here, so no per-trade events fire during the replay; pblnRealtime only controls
    ''' the single summary event at the end.
    ''' </summary>
    Private Sub InitReport(Optional ByVal pblnRealtime As Boolean = False)
        ' ExitLock sits in Finally so the write lock is released even if a fill throws part-way
        ' through the replay.
        moHost.EnterWriteLock("PositionReport::InitReport", -1)
        Try
            ' Clear trade lists and statistics
            moTradeReports.Clear()
            moOpenLongTrades.Clear()
            moOpenShortTrades.Clear()
            ClearStats()

            ' Get sorted list of trades
            Dim moSortTrades As ArrayList = GetSortedTrades()

            ' Process the trade fill
            Dim intTrade As Integer
            ' Order matters: netting depends on which opposite trades are still open when each
            ' fill arrives, so the fills must be replayed in time order.
            For intTrade = 0 To moSortTrades.Count - 1
                ProcessFill(moSortTrades(intTrade), False)
            Next intTrade

            ' Raise a position report update event
            If pblnRealtime Then RaiseEvent PositionReportUpdate(Me)
        Finally
            moHost.ExitLock("PositionReport::InitReport")
        End Try
    End Sub

    ''' <summary>
    ''' Flattens every order's trades into OrderTrade pairs, drops trades dated before their order,
    ''' and sorts ascending by trade time through OrderTrade.CompareTo. ArrayList.Sort is not
    ''' stable, so fills with equal times can come out in any relative order.
    ''' </summary>
    Private Function GetSortedTrades() As ArrayList
        ' Create a list of trades, sorted by fill time

        ' Build a list of trades
        Dim SortTrades As New ArrayList()
        For Each oOrder As Order In moPosition.Orders

            For Each oTrade As Trade In oOrder.Trades.Trades
                ' Skip trades before order entry time (canonical dataset refresh issue)
                If Date.Compare(oTrade.TradeDate, oOrder.TradeDate) < 0 Then
                    ' A trade dated exactly at the order's trade date is kept; only strictly
                    ' earlier ones are skipped.
                    Continue For
                End If

                ' Add to end of list
                SortTrades.Add(New OrderTrade(oOrder, oTrade))
            Next
        Next

        ' Sort trades by time
        SortTrades.Sort()

        Return SortTrades
    End Function

    ''' <summary>
    ''' A buy extends longs and closes shorts, and a sell does the reverse. For example, with open
    ''' shorts of 3 and 2 lots and a buy of 7, the first short closes 3 (4 left), the second closes
    ''' 2 (2 left), and the leftover 2 open a new long report. Opening fills never touch the
    ''' statistics; only netting calls UpdateStats.
    ''' </summary>
    Private Sub ProcessFill(ByVal poOrderTrade As OrderTrade, ByVal pbRealtime As Boolean)
        Dim oOpenTrades As TradeReportList
        Dim oCloseTrades As TradeReportList

        ' Determine which open trades to check for netting
        If poOrderTrade.Order.BuySell = BuySell.Buy Then
            oOpenTrades = moOpenLongTrades
            oCloseTrades = moOpenShortTrades
        Else
            oOpenTrades = moOpenShortTrades
            oCloseTrades = moOpenLongTrades
        End If

        ' Net trade against open trades if any exist
        If oCloseTrades.Count > 0 Then
            ' Net trade until no more volume available, or no more open trades exist to net against
            Dim intVolumeRemaining As Integer = poOrderTrade.Trade.Volume
            ' The loop stops when the fill's volume is used up or no opposite trades remain;
            ' oCloseTrades(0) is always the oldest open opposite trade.
            Do While oCloseTrades.Count > 0 AndAlso intVolumeRemaining > 0
                ' Find the first trade to net against
                Dim oTradeReport As TradeReport = oCloseTrades(0)

                ' Close position, up to maximum of available close volume
                Dim intCloseVolume As Integer = oTradeReport.ClosePosition(poOrderTrade, intVolumeRemaining)
                ' ClosePosition returns how much of the remaining volume it consumed; the rest
                ' carries on to the next oldest opposite trade.
                intVolumeRemaining -= intCloseVolume

                ' Remove trade from open trade list, if closed
                If oTradeReport.Closed Then oCloseTrades.Remove(0)

                ' Update statistics (close-reversal)
                UpdateStats(oTradeReport, pbRealtime)

                ' Raise an event (close-reversal)
                If pbRealtime Then RaiseEvent TradeReportUpdate(Me, oTradeReport)

                ' Create a new trade, if applicable
                If oTradeReport.OpenVolume > 0 Then
                    ' Aggregate reversal trades of the same order into single trade report
                    Dim oExistingTradeReport As TradeReport = Nothing
                    ' If the netted report still has open volume after the close, its closed part
                    ' is recorded as a separate report. This searches for an earlier closure
                    ' report with the same open order, an open time within the same second as this
                    ' fill (as measured by DateDiff), the opposite side and some close volume, so
                    ' several fills that close one trade at one moment merge into a single report.
                    For Each oReport As TradeReport In moTradeReports
                        If oReport.OpenOrder.UniqueID = oTradeReport.OpenOrder.UniqueID AndAlso DateDiff(DateInterval.Second, oReport.OpenTime, poOrderTrade.Trade.Time) = 0 AndAlso oReport.Side <> oTradeReport.Side AndAlso oReport.CloseVolume > 0 Then
                            oExistingTradeReport = oReport
                            Exit For
                        End If
                    Next

                    ' Create a new trade report for closure
                    If oExistingTradeReport Is Nothing Then
                        ' The new closure report carries the original report's open order, price
                        ' and time, plus this fill's order, price, closing volume and time, and
                        ' joins only the sequential list, never an open list.
                        oExistingTradeReport = New TradeReport(moHost, oTradeReport.OpenOrder, oTradeReport.OpenPrice, 0, oTradeReport.OpenTime, poOrderTrade.Order, poOrderTrade.Trade.Price, intCloseVolume, poOrderTrade.Trade.Time)
                        moTradeReports.Add(oExistingTradeReport)
                    Else
                        ' Adds this fill's closing volume, at this fill's price, to the closure
                        ' report found above.
                        oExistingTradeReport.AggregateClosePosition(intCloseVolume, poOrderTrade.Trade.Price)
                    End If

                    ' Update statistics (new-reversal)
                    UpdateStats(oExistingTradeReport, pbRealtime)

                    ' Raise an event (new-reversal)
                    If pbRealtime Then RaiseEvent TradeReportUpdate(Me, oExistingTradeReport)
                End If
            Loop

            ' Create new trade if volume still remaining
            If intVolumeRemaining > 0 Then
                ' Create a new trade (reversal)
                Dim oTradeReport As New TradeReport(moHost, poOrderTrade, intVolumeRemaining)
                ' Volume left after every opposite trade has been flattened reverses the position.
                ' For example, 3 open longs and a sell of 5 close the 3 and open a 2-lot short,
                ' which is added to both its side's open list and the sequential list.
                oOpenTrades.Add(oTradeReport)
                moTradeReports.Add(oTradeReport)

                ' Raise an event (new trade, reversal)
                If pbRealtime Then RaiseEvent TradeReportUpdate(Me, oTradeReport)
            End If
        Else
            ' Check most recent open trade for a match to the order
            ' Scenarios requiring updates to same trade:
            '   1) Split partial trades (same time)
            '   2) Partial fill order (different time) - counts as new open trade
            If oOpenTrades.Count > 0 AndAlso oOpenTrades(oOpenTrades.Count - 1).OpenOrder.UniqueID = poOrderTrade.Order.UniqueID AndAlso DateDiff(DateInterval.Second, oOpenTrades(oOpenTrades.Count - 1).OpenTime, poOrderTrade.Trade.Time) = 0 Then
                ' Aggregate trades with identical open time
                Dim oTradeReport As TradeReport = oOpenTrades(oOpenTrades.Count - 1)
                ' Merges the fill into the newest open report on the same side, but only when it
                ' comes from the same order within the same second. A later partial fill of that
                ' order falls through to a fresh report instead.
                oTradeReport.AggregateOpenPosition(poOrderTrade.Trade.Volume, poOrderTrade.Trade.Price)

                ' Raise an event (aggregate)
                If pbRealtime Then RaiseEvent TradeReportUpdate(Me, oTradeReport)
            Else
                ' Create a new trade (fresh)
                Dim oTradeReport As New TradeReport(moHost, poOrderTrade, poOrderTrade.Trade.Volume)
                ' The fresh report goes on the open list so later opposite fills can net against
                ' it, and on the sequential list for display.
                oOpenTrades.Add(oTradeReport)
                moTradeReports.Add(oTradeReport)

                ' Raise an event (new trade)
                If pbRealtime Then RaiseEvent TradeReportUpdate(Me, oTradeReport)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A report whose side is Buy counts as long; any other side counts as short. Within each group
    ''' the outcome bucket is chosen by the sign of PLPrice: above zero wins, below zero loses, and
    ''' exactly zero is breakeven.
    ''' </summary>
    Private Sub UpdateStats(ByVal poTradeReport As TradeReport, ByVal pblnRealtime As Boolean)
        ' Calculate total position statistics
        TotalTrades.UpdateStats(poTradeReport)
        If poTradeReport.PLPrice.Value > 0 Then
            TotalWinningTrades.UpdateStats(poTradeReport)
        ElseIf poTradeReport.PLPrice.Value < 0 Then
            TotalLosingTrades.UpdateStats(poTradeReport)
        Else
            TotalBreakevenTrades.UpdateStats(poTradeReport)
        End If

        ' Calculate long position statistics
        If poTradeReport.Side = BuySell.Buy Then
            LongTrades.UpdateStats(poTradeReport)
            If poTradeReport.PLPrice.Value > 0 Then
                LongWinningTrades.UpdateStats(poTradeReport)
            ElseIf poTradeReport.PLPrice.Value < 0 Then
                LongLosingTrades.UpdateStats(poTradeReport)
            Else
                LongBreakevenTrades.UpdateStats(poTradeReport)
            End If
        Else
            ShortTrades.UpdateStats(poTradeReport)
            If poTradeReport.PLPrice.Value > 0 Then
                ShortWinningTrades.UpdateStats(poTradeReport)
            ElseIf poTradeReport.PLPrice.Value < 0 Then
                ShortLosingTrades.UpdateStats(poTradeReport)
            Else
                ShortBreakevenTrades.UpdateStats(poTradeReport)
            End If
        End If

        ' Consecutive wins/losses are calculated on the fly

        ' Raise event
        If pblnRealtime Then
            ' Fires once per stats update, so a fill that nets against several trades raises
            ' several summary events.
            RaiseEvent PositionReportUpdate(Me)
        End If
    End Sub

    ''' <summary>
    ''' InitReport calls this before replaying, so a rebuild starts from zero instead of adding onto
    ''' the previous totals.
    ''' </summary>
    Private Sub ClearStats()
        TotalTrades.Clear()
        TotalWinningTrades.Clear()
        TotalBreakevenTrades.Clear()
        TotalLosingTrades.Clear()

        LongTrades.Clear()
        LongWinningTrades.Clear()
        LongBreakevenTrades.Clear()
        LongLosingTrades.Clear()

        ShortTrades.Clear()
        ShortWinningTrades.Clear()
        ShortBreakevenTrades.Clear()
        ShortLosingTrades.Clear()
    End Sub

    ''' <summary>
    ''' Running aggregates for one bucket: trade and contract counts, total, max and min P/L,
    ''' durations, and win/loss streaks. The P/L fields stay Nothing until the first update or after
    ''' Clear.
    ''' </summary>
    Public Class Stats
        Private moMarket As Market

        Private miNumTrades As Integer
        Private miNumContracts As Integer
        Private moTotalPLPrice As Price?
        Private moMaxPLPrice As Price?
        Private moMinPLPrice As Price?
        Private mlTotalDuration As Long
        Private mlMaxDuration As Long
        Private mlMinDuration As Long
        Private miMaxConsecutiveWin As Integer = 0
        Private miConsecutiveWin As Integer = 0
        Private miMaxConsecutiveLoss As Integer = 0
        Private miConsecutiveLoss As Integer

        Friend Sub New(ByVal poMarket As Market)
            moMarket = poMarket
        End Sub

        ''' <summary>
        ''' The first update seeds max and min directly from the report, because the Nothing and 0
        ''' starting values would skew Max and Min. A minimum duration that started at 0 would never
        ''' rise, for example.
        ''' </summary>
        Friend Sub UpdateStats(ByVal poTradeReport As TradeReport)
            ' Maintain max/min P/L
            If miNumTrades = 0 Then
                moMaxPLPrice = poTradeReport.PLPrice
                moMinPLPrice = poTradeReport.PLPrice

                mlMaxDuration = poTradeReport.Duration
                mlMinDuration = poTradeReport.Duration
            Else
                moMaxPLPrice = Price.Max(moMaxPLPrice, poTradeReport.PLPrice)
                moMinPLPrice = Price.Min(moMinPLPrice, poTradeReport.PLPrice)

                mlMaxDuration = Math.Max(mlMaxDuration, poTradeReport.Duration)
                mlMinDuration = Math.Min(mlMinDuration, poTradeReport.Duration)
            End If

            ' Update stats
            miNumTrades += 1
            ' A report's contracts are its close volume plus its open volume.
            miNumContracts += poTradeReport.CloseVolume + poTradeReport.OpenVolume
            ' The total P/L starts as Nothing, so the first report assigns it and later reports
            ' add to it.
            If moTotalPLPrice.HasValue Then
                moTotalPLPrice += poTradeReport.PLPrice
            Else
                moTotalPLPrice = poTradeReport.PLPrice
            End If
            mlTotalDuration += poTradeReport.Duration

            ' Consecutive wins
            If poTradeReport.PLPrice.Value > 0 Then
                miConsecutiveWin += 1
                miConsecutiveLoss = 0
            ElseIf poTradeReport.PLPrice.Value < 0 Then
                miConsecutiveWin = 0
                miConsecutiveLoss += 1
            End If
            miMaxConsecutiveWin = Math.Max(miMaxConsecutiveWin, miConsecutiveWin)
            miMaxConsecutiveLoss = Math.Max(miMaxConsecutiveLoss, miConsecutiveLoss)
        End Sub

        ''' <summary>
        ''' Returns the bucket to a fresh state, so the next UpdateStats takes the miNumTrades = 0
        ''' seeding branch again.
        ''' </summary>
        Friend Sub Clear()
            miNumTrades = 0
            miNumContracts = 0
            moTotalPLPrice = Nothing
            moMaxPLPrice = Nothing
            moMinPLPrice = Nothing
            mlTotalDuration = 0
            mlMaxDuration = 0
            mlMinDuration = 0

            miConsecutiveWin = 0
            miConsecutiveLoss = 0
            miMaxConsecutiveWin = 0
            miMaxConsecutiveLoss = 0
        End Sub

        Public ReadOnly Property NumTrades() As Integer
            Get
                Return miNumTrades
            End Get
        End Property

        Public ReadOnly Property NumContracts() As Integer
            Get
                Return miNumContracts
            End Get
        End Property

        Public ReadOnly Property PLPrice() As Price?
            Get
                Return moTotalPLPrice
            End Get
        End Property

        Public ReadOnly Property MaxPLPrice() As Price?
            Get
                Return moMaxPLPrice
            End Get
        End Property

        Public ReadOnly Property MinPLPrice() As Price?
            Get
                Return moMinPLPrice
            End Get
        End Property

        Public ReadOnly Property Duration() As Long
            Get
                Return mlTotalDuration
            End Get
        End Property

        Public ReadOnly Property MaxDuration() As Long
            Get
                Return mlMaxDuration
            End Get
        End Property

        Public ReadOnly Property MinDuration() As Long
            Get
                Return mlMinDuration
            End Get
        End Property

        ''' <summary>
        ''' Nothing when no trades are recorded; otherwise the total P/L divided by the trade count,
        ''' with a missing total taken as the default Price.
        ''' </summary>
        Public ReadOnly Property PLPricePerTrade() As Price?
            Get
                If miNumTrades = 0 Then
                    Return Nothing
                Else
                    Return moTotalPLPrice.GetValueOrDefault() / CLng(miNumTrades)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same as the per-trade average but divided by contracts, so a 2-lot trade weighs twice as
        ''' much as a 1-lot trade.
        ''' </summary>
        Public ReadOnly Property PLPricePerContract() As Price?
            Get
                If miNumContracts = 0 Then
                    Return Nothing
                Else
                    Return moTotalPLPrice.GetValueOrDefault() / CLng(miNumContracts)
                End If
            End Get
        End Property

        ''' <summary>
        ''' VB's "/" operator divides in floating point, and Convert.ToInt32 rounds to the nearest
        ''' even integer, so a total of 5 over 2 trades gives 2.5, which becomes 2, and 7 over 2
        ''' gives 3.5, which becomes 4.
        ''' </summary>
        Public ReadOnly Property DurationPerTrade() As Long
            Get
                If miNumTrades = 0 Then
                    Return 0
                Else
                    ' Clamp to Int32 range for consumers that use Int32
                    Return Convert.ToInt32(Math.Max(Math.Min(mlTotalDuration / miNumTrades, Int32.MaxValue), Int32.MinValue))
                End If
            End Get
        End Property

        Public ReadOnly Property MaxConsecutiveWin() As Integer
            Get
                Return miMaxConsecutiveWin
            End Get
        End Property

        Public ReadOnly Property MaxConsecutiveLoss() As Integer
            Get
                Return miMaxConsecutiveLoss
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Pairs a fill with its order so ProcessFill can read the side and order identity. CompareTo
    ''' orders pairs by trade time, and DirectCast throws if the pair is compared with any other
    ''' type.
    ''' </summary>
    Friend Class OrderTrade
        Implements IComparable

        Public ReadOnly Order As Order
        Public ReadOnly Trade As Trade

        Friend Sub New(ByVal poOrder As Order, ByVal poTrade As Trade)
            Order = poOrder
            Trade = poTrade
        End Sub

        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            ' Sort in ascending order
            Return Trade.Time.CompareTo(DirectCast(obj, OrderTrade).Trade.Time)
        End Function
    End Class

    ''' <summary>
    ''' Rebuilds the report without raising a summary event, because InitReport defaults
    ''' pblnRealtime to False.
    ''' </summary>
    Private Sub moPosition_PositionComplete(ByVal poPosition As Position) Handles moPosition.PositionComplete
        ' Reinitialize position report
        InitReport()
    End Sub

    ''' <summary>
    ''' Live path: one fill is netted incrementally against the open lists left by earlier fills,
    ''' raising events as it goes.
    ''' </summary>
    Private Sub moPosition_OrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade) Handles moPosition.OrderFill
        ' Process fill
        ProcessFill(New OrderTrade(poOrder, poTrade), True)
    End Sub

    ''' <summary>
    ''' Removing orders can undo netting that has already been done, so the whole report is rebuilt
    ''' from the remaining orders, followed by one PositionReportUpdate.
    ''' </summary>
    Private Sub moPosition_OrderRemoved(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moPosition.OrderRemoved
        ' Reinitialize position report
        InitReport(True)
    End Sub

End Class


''' <summary>
''' Read-only projections of a PositionReport and its Position; every property reads the current
''' statistics on each call and caches nothing.
''' </summary>
Public Class PositionReportDisplay
    Private moHost As Host
    Private moPositionReport As PositionReport

    Public ReadOnly Property Market() As String
        Get
            Return moPositionReport.Position.Market.Display.Description(True)
        End Get
    End Property

    Public ReadOnly Property TotalTrades() As Integer
        Get
            Return moPositionReport.TotalTrades.NumTrades
        End Get
    End Property

    Public ReadOnly Property TotalWinningTrades() As Integer
        Get
            Return moPositionReport.TotalWinningTrades.NumTrades
        End Get
    End Property

    Public ReadOnly Property TotalLosingTrades() As Integer
        Get
            Return moPositionReport.TotalLosingTrades.NumTrades
        End Get
    End Property

    Public ReadOnly Property TotalBreakevenTrades() As Integer
        Get
            Return moPositionReport.TotalBreakevenTrades.NumTrades
        End Get
    End Property

    Public ReadOnly Property TotalContracts() As Integer
        Get
            Return moPositionReport.TotalTrades.NumContracts
        End Get
    End Property
    Public ReadOnly Property AvgPLPerTrade() As Decimal
        Get
            ' Converts the average per-trade P/L from price units to cash for this market, falling
            ' back to 0 when the converted value is Nothing.
            Return If(Price.ToCash(moPositionReport.Position.Market, moPositionReport.TotalTrades.PLPricePerTrade), 0D)
        End Get
    End Property

    Public ReadOnly Property PL() As Decimal
        Get
            ' With the BestBidOffer setting this uses Position.PL; any other setting uses PLTrade.
            ' NetPL makes the same choice and then subtracts fees and commissions.
            If moHost.Settings.UPLCalculation = Settings.UPLCalculationType.BestBidOffer Then
                Return moPositionReport.Position.PL
            Else
                Return moPositionReport.Position.PLTrade
            End If
        End Get
    End Property

    Public ReadOnly Property NetPL() As Decimal
        Get
            If moHost.Settings.UPLCalculation = Settings.UPLCalculationType.BestBidOffer Then
                Return moPositionReport.Position.PL - moPositionReport.Position.FeesAndCommissions
            Else
                Return moPositionReport.Position.PLTrade - moPositionReport.Position.FeesAndCommissions
            End If
        End Get
    End Property

    Public ReadOnly Property FeesAndCommissions() As Decimal
        Get
            Return moPositionReport.Position.FeesAndCommissions
        End Get
    End Property

    Public ReadOnly Property AvgWin() As Decimal
        Get
            ' Average cash P/L over winning trades only; AvgLoss below does the same over losing
            ' trades.
            Return If(Price.ToCash(moPositionReport.Position.Market, moPositionReport.TotalWinningTrades.PLPricePerTrade), 0D)
        End Get
    End Property

    Public ReadOnly Property AvgLoss() As Decimal
        Get
            Return If(Price.ToCash(moPositionReport.Position.Market, moPositionReport.TotalLosingTrades.PLPricePerTrade), 0D)
        End Get
    End Property

    Public ReadOnly Property LongTrades() As Integer
        Get
            Return moPositionReport.LongTrades.NumTrades
        End Get
    End Property

    Public ReadOnly Property ShortTrades() As Integer
        Get
            Return moPositionReport.ShortTrades.NumTrades
        End Get
    End Property

    ''' <summary>
    ''' Wins over wins plus losses, with breakevens left out, so 3 wins, 1 loss and 2 breakevens
    ''' give 0.75; the -1 sentinel means no decided trades.
    ''' </summary>
    Public ReadOnly Property TotalPerWin() As Decimal
        Get
            If moPositionReport.TotalWinningTrades.NumTrades + moPositionReport.TotalLosingTrades.NumTrades = 0 Then
                Return -1
            Else
                Return CDec(moPositionReport.TotalWinningTrades.NumTrades) / (moPositionReport.TotalWinningTrades.NumTrades + moPositionReport.TotalLosingTrades.NumTrades)
            End If
        End Get
    End Property

    Public ReadOnly Property TotalPerWinPC() As String
        Get
            Dim dblValue As Decimal = TotalPerWin()
            ' Any value at or below zero, which covers both the -1 sentinel and a true 0%, shows
            ' as an empty string; 0.75 shows as "75.00%".
            If dblValue > 0 Then
                Return Format(dblValue, "0.00%")
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike TotalPerWin, this divides by all long trades including breakevens, so 3 wins, 1 loss
    ''' and 2 breakevens give 0.5; ShortPercentWin works the same way.
    ''' </summary>
    Public ReadOnly Property LongPercentWin() As Decimal
        Get
            If moPositionReport.LongTrades.NumTrades = 0 Then
                Return -1
            Else
                Return CDec(moPositionReport.LongWinningTrades.NumTrades) / moPositionReport.LongTrades.NumTrades
            End If
        End Get
    End Property

    Public ReadOnly Property LongPercentWinPC() As String
        Get
            Dim dblValue As Decimal = LongPercentWin()
            If dblValue > 0 Then
                Return Format(dblValue, "0.00%")
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property ShortPercentWin() As Decimal
        Get
            If moPositionReport.ShortTrades.NumTrades = 0 Then
                Return -1
            Else
                Return CDec(moPositionReport.ShortWinningTrades.NumTrades) / moPositionReport.ShortTrades.NumTrades
            End If
        End Get
    End Property

    Public ReadOnly Property ShortPercentWinPC() As String
        Get
            Dim dblValue As Decimal = ShortPercentWin()
            If dblValue > 0 Then
                Return Format(dblValue, "0.00%")
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Wins and losses only, with breakevens left out, so 3 wins and 1 loss show as "3:1".
    ''' </summary>
    Public ReadOnly Property WLRatioTrades() As String
        Get
            ' Get number of winning trades
            Dim intWins As Integer = moPositionReport.TotalWinningTrades.NumTrades
            Dim intLosses As Integer = moPositionReport.TotalLosingTrades.NumTrades

            Return String.Format("{0}:{1}", intWins, intLosses)
        End Get
    End Property

    Public ReadOnly Property WLRatioDecTrades() As String
        Get
            ' Get number of winning/losing trades
            Dim intWins As Integer = moPositionReport.TotalWinningTrades.NumTrades
            ' Here losses are the total minus wins, so breakevens count as losses: 3 wins, 1 loss
            ' and 2 breakevens give 3/3, shown as "1.00", and an empty string when nothing counts
            ' as a loss.
            Dim intLosses As Integer = Math.Max(moPositionReport.TotalTrades.NumTrades - intWins, 0)

            ' Return ratio
            If intLosses > 0 Then
                Return Format(CDbl(intWins) / CDbl(intLosses), "#,##0.00")
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property WLRatioContracts() As String
        Get
            ' Get number of winning/losing trades
            Dim intWins As Integer = moPositionReport.TotalWinningTrades.NumContracts
            ' Contract-based ratio in which every non-winning contract, breakevens included,
            ' counts on the loss side.
            Dim intLosses As Integer = Math.Max(moPositionReport.TotalTrades.NumContracts - intWins, 0)

            ' Return ratio
            Return String.Format("{0}:{1}", intWins, intLosses)
        End Get
    End Property

    Public ReadOnly Property WLRatioDecContracts() As String
        Get
            ' Get number of winning/losing trades
            Dim intWins As Integer = moPositionReport.TotalWinningTrades.NumContracts
            Dim intLosses As Integer = Math.Max(moPositionReport.TotalTrades.NumContracts - intWins, 0)

            ' Return ratio
            If intLosses > 0 Then
                Return Format(CDbl(intWins) / CDbl(intLosses), "#,##0.00")
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property AvgTradeDuration() As String
        Get
            ' Treats DurationPerTrade as seconds and converts it to ticks for the TimeSpan, so an
            ' average of 90 shows as "00:01:30".
            Dim oTime As TimeSpan = New TimeSpan(moPositionReport.TotalTrades.DurationPerTrade * TimeSpan.TicksPerSecond)
            Return oTime.ToString()
        End Get
    End Property

    Public ReadOnly Property AvgTradeDurationWin() As String
        Get
            Dim oTime As TimeSpan = New TimeSpan(moPositionReport.TotalWinningTrades.DurationPerTrade * TimeSpan.TicksPerSecond)
            Return oTime.ToString()
        End Get
    End Property

    Public ReadOnly Property AvgTradeDurationLoss() As String
        Get
            Dim oTime As TimeSpan = New TimeSpan(moPositionReport.TotalLosingTrades.DurationPerTrade * TimeSpan.TicksPerSecond)
            Return oTime.ToString()
        End Get
    End Property

    Public ReadOnly Property MaxConsecutiveWin() As Integer
        Get
            ' The streaks come from the Total bucket, so they span both long and short trades in
            ' processing order.
            Return moPositionReport.TotalTrades.MaxConsecutiveWin
        End Get
    End Property

    Public ReadOnly Property MaxConsecutiveLoss() As Integer
        Get
            Return moPositionReport.TotalTrades.MaxConsecutiveLoss
        End Get
    End Property

    ''' <summary>
    ''' Only stores references; PositionReport creates this after its statistics are built, and
    ''' every property reads through these references.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, ByVal poPositionReport As PositionReport)
        moHost = poHost
        moPositionReport = poPositionReport
    End Sub

End Class
