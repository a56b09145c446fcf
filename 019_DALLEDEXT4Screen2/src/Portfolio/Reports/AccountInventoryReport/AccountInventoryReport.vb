' Builds and fills a strike-by-strike inventory grid of net positions with aggregated greeks,
' grouped by underlying and then by future or option series. OnInitGrid defines the columns once,
' and the column layout must match the row arrays that OnGetRowData builds: slot 0 holds the
' GroupRow, and slots 1 to 10 feed the visible columns. The remaining grid callbacks read that
' GroupRow back from slot 0. They use it to draw group headers, format cell text, colour the Net
' cell and answer hit-test lookups. Settlement and prelim-settlement analyzer modes change both
' the headers and which columns are visible.
Imports T4.Api
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Portfolio.Config

Namespace Portfolio.Reports.AccountInventoryReport
    ''' <summary>
    ''' Report whose rows are one per underlying, contract, expiry and strike (plus type and support
    ''' status), carrying call, put and net quantities and a summed GreekResults; positions that are
    ''' not supported are reported separately as exclusion rows.
    ''' </summary>
    Friend Class AccountInventoryReport
        Inherits ReportBase

        Private cGroupRow As Integer = 0
        Private mblnApplyWeightedGreeks As Boolean = False

        ''' <summary>
        ''' Rebuilds the full column set from the current view settings and analyzer config, between
        ''' BeginUpdate and EndUpdate, then sets sorting, grouping and the Net column colour; any
        ''' exception is traced and the grid update is still closed.
        ''' </summary>
        Public Overrides Sub OnInitGrid()

            Try

                ' Per-view visibility flags for the optional columns, looked up by this report's
                ' view ID; each Show flag becomes the visible argument of one column below.
                Dim showACI As DALLEDEX.T4Screen2.Portfolio.Config.ViewConfig = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.PortfolioViews.GetView(Config.ViewID)

                Dim StrikeDisplay As String = ResourceManager.GetResourceString(Me.[GetType](), "Strike (K)")
                Dim CallDisplay As String = ResourceManager.GetResourceString(Me.[GetType](), "Call")
                Dim PutDisplay As String = ResourceManager.GetResourceString(Me.[GetType](), "Put")
                Dim NetDisplay As String = ResourceManager.GetResourceString(Me.[GetType](), "Net")
                Dim StrikeDistancePercentageDisplay As String = ResourceManager.GetResourceString(Me.[GetType](), "K Dist%")
                Dim StrikeStDevDteDisplay As String = ResourceManager.GetResourceString(Me.[GetType](), "K StdevDTE")
                Dim StrikeStDevDisplay As String = ResourceManager.GetResourceString(Me.[GetType](), "K Stdev")
                Dim VolatilityDisplay As String = ResourceManager.GetResourceString(Me.[GetType](), "Volatility")
                ' Two-element label arrays: element 0 is the plain label, element 1 is the
                ' weighted or settle variant, selected later by index_SelectedPrice or
                ' index_Delta.
                Dim PriceDisplay() = {ResourceManager.GetResourceString(Me.[GetType](), "Theo Price"), ResourceManager.GetResourceString(Me.[GetType](), "TheoSettlePrice")}
                Dim SettleDisplay As String = ResourceManager.GetResourceString(Me.[GetType](), "Settle")
                Dim SettleLessTheoSettleDisplay As String = ResourceManager.GetResourceString(Me.[GetType](), "Settle-TheoSettle")
                Dim SettleLessTheoSettlePLDisplay As String = ResourceManager.GetResourceString(Me.[GetType](), "P&L:Settle-TheoSettle")
                Dim SettleLessTheoSettleNetPLDisplay As String = ResourceManager.GetResourceString(Me.[GetType](), "NetP&L:Settle-TheoSettle")
                Dim NetEquityDisplay As String = ResourceManager.GetResourceString(Me.[GetType](), "Net Equity")
                Dim DeltaDisplay() = {ResourceManager.GetResourceString(Me.[GetType](), "Net Delta"), ResourceManager.GetResourceString(Me.[GetType](), "W Net Delta")}
                Dim ExpiryDeltaDisplay() = {ResourceManager.GetResourceString(Me.[GetType](), "Net Expiry Delta"), ResourceManager.GetResourceString(Me.[GetType](), "W Net Expiry Delta")}
                Dim VegaDisplay() = {ResourceManager.GetResourceString(Me.[GetType](), "Net Vega$"), ResourceManager.GetResourceString(Me.[GetType](), "W Net Vega$")}
                Dim GammaDisplay() = {ResourceManager.GetResourceString(Me.[GetType](), "Net Gamma"), ResourceManager.GetResourceString(Me.[GetType](), "W Net Gamma")}
                Dim ThetaDisplay() = {ResourceManager.GetResourceString(Me.[GetType](), "Net Theta$"), ResourceManager.GetResourceString(Me.[GetType](), "W Net Theta$")}
                Dim OEVDisplay() = {ResourceManager.GetResourceString(Me.[GetType](), "Net OEV"), ResourceManager.GetResourceString(Me.[GetType](), "W Net OEV")}
                Dim OEGDisplay() = {ResourceManager.GetResourceString(Me.[GetType](), "Net OEG"), ResourceManager.GetResourceString(Me.[GetType](), "W Net OEG")}
                Dim OETDisplay() = {ResourceManager.GetResourceString(Me.[GetType](), "Net OET"), ResourceManager.GetResourceString(Me.[GetType](), "W Net OET")}
                Dim DeltaVolDisplay() = {ResourceManager.GetResourceString(Me.[GetType](), "Net DeltaVol"), ResourceManager.GetResourceString(Me.[GetType](), "W Net DeltaVol")}
                Dim VegaVolDisplay() = {ResourceManager.GetResourceString(Me.[GetType](), "Net VegaVol"), ResourceManager.GetResourceString(Me.[GetType](), "W Net VegaVol")}

                ' Indexes into the two-element greek label arrays; only the header text changes
                ' with weighting, and the column names stay the same so formatting by name still
                ' works.
                Const iNetDeltaInfo = 0
                Const iWNetDeltaInfo = 1

                Dim index_Delta As Integer = iNetDeltaInfo
                Dim index_WDelta As Integer = iWNetDeltaInfo

                ' With weighting on, every greek column header takes element 1, e.g. "W Net Delta"
                ' instead of "Net Delta".
                If Config.ApplyWeight Then
                    index_Delta = index_WDelta
                End If

                Dim iTheoPrice As Integer = 0
                Dim iTheoSettlePrice As Integer = 1

                Dim index_SelectedPrice As Integer = iTheoPrice
                ' True for Settlement or PrelimSettlement mode only; it switches the price header
                ' to the settle label, forces Call, Put, price and Net Equity visible, and is the
                ' sole visibility switch for the four Settle columns.
                Dim blnForceSettle As Boolean = Config.AnalyzerMode = AnalyzerFormConfig.AnalyzerModeType.Settlement OrElse Config.AnalyzerMode = AnalyzerFormConfig.AnalyzerModeType.PrelimSettlement

                If blnForceSettle Then
                    index_SelectedPrice = iTheoSettlePrice
                End If

                ' Suspends grid redraw while columns are replaced; the matching EndUpdate sits in
                ' Finally so an exception cannot leave the grid suspended.
                Grid.BeginUpdate()

                Dim cols As New List(Of GridColumn)()

                Dim col As GridColumn = Nothing

                ' The third argument lines up with the slot in each row array from OnGetRowData,
                ' so this column reads slot 1, which holds g.UpdateID.
                col = New GridColumn("UpdateID", ResourceManager.GetResourceString(Me.[GetType](), "Update ID"), 1, FormatType.[String], "", False, 80)
                cols.Add(col)

                ' Slots 2 and 3 carry the two group keys; both columns are marked grouped further
                ' down, giving the two header levels drawn by OnGridCustomDrawGroupRow.
                Dim cUndGroupCol As GridColumn = New GridColumn("GroupID", ResourceManager.GetResourceString(Me.[GetType](), "Group ID"), 2, FormatType.[String], "", False, 80)
                cols.Add(cUndGroupCol)
                Dim cUndGroupCol2 As GridColumn = New GridColumn("GroupID2", ResourceManager.GetResourceString(Me.[GetType](), "Group ID2"), 3, FormatType.[String], "", False, 80)
                cols.Add(cUndGroupCol2)
                Dim SortIDCol As GridColumn = New GridColumn("SortID", ResourceManager.GetResourceString(Me.[GetType](), "Sort ID"), 4, FormatType.[String], "", False, 80)
                cols.Add(SortIDCol)

                col = New GridColumn("Expiry", ResourceManager.GetResourceString(Me.[GetType](), "Expiry"), 5, FormatType.[Integer], "", True, 70)
                cols.Add(col)

                ' Reads slot 6 (StrikeCash) for its value, but OnGridCustomFormatCellDisplayText
                ' replaces the text with the row's StrikeDisplay string.
                col = New GridColumn("Strike", StrikeDisplay, 6, FormatType.[Integer], "", True, 70)
                cols.Add(col)

                ' The view flag drives both Call and Put columns; in settlement modes they are
                ' always shown regardless of the flag.
                Dim CallVisible As Boolean = showACI.ShowAcctInvStrikeCallPutInventory

                If blnForceSettle Then
                    CallVisible = True
                End If

                col = New GridColumn("Call", CallDisplay, 7, FormatType.[String], "", CallVisible, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                col = New GridColumn("Put", PutDisplay, 8, FormatType.[String], "", CallVisible, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                ' Kept in a variable so its background can be set after the columns are added; it
                ' reads slot 9, the sum of every position in the group.
                Dim netCol As GridColumn = New GridColumn("Net", NetDisplay, 9, FormatType.[String], "", True, 50)
                netCol.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(netCol)

                ' All columns from here on use slot 10, the row's GreekResults object; their text
                ' is produced per column name by OnGridCustomFormatCellDisplayText, not by the
                ' grid's own formatting.
                col = New GridColumn("StrikeDistancePercentage", StrikeDistancePercentageDisplay, 10, FormatType.[String], "", showACI.ShowAcctInvStrikeDistancePercentage, 50)
                cols.Add(col)

                col = New GridColumn("StrikeStDevDTE", StrikeStDevDteDisplay, 10, FormatType.[String], "", showACI.ShowAcctInvStrikeStDevDTE, 50)
                cols.Add(col)

                col = New GridColumn("StrikeStDev", StrikeStDevDisplay, 10, FormatType.[String], "", showACI.ShowAcctInvStrikeStDev, 50)
                cols.Add(col)

                col = New GridColumn("Volatility", VolatilityDisplay, 10, FormatType.[String], "", showACI.ShowAcctInvStrikeVol, 50)
                cols.Add(col)

                Dim PriceVisible As Boolean = showACI.ShowAcctInvPrice

                If blnForceSettle Then
                    PriceVisible = True
                End If

                ' Header is "Theo Price" normally and "TheoSettlePrice" in settlement modes, e.g.
                ' PrelimSettlement gives index 1.
                col = New GridColumn("TheoPrice", PriceDisplay(index_SelectedPrice), 10, FormatType.[String], "", PriceVisible, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                ' Settle and the three settle-less-theo-settle columns have no view flag: they are
                ' visible only when blnForceSettle is true.
                col = New GridColumn("Settle", SettleDisplay, 10, FormatType.[String], "", blnForceSettle, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                col = New GridColumn("SettleLessTheoSettle", SettleLessTheoSettleDisplay, 10, FormatType.[String], "", blnForceSettle, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                col = New GridColumn("SettleLessTheoSettlePL", SettleLessTheoSettlePLDisplay, 10, FormatType.[String], "", blnForceSettle, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                col = New GridColumn("SettleLessTheoSettleNetPL", SettleLessTheoSettleNetPLDisplay, 10, FormatType.[String], "", blnForceSettle, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                Dim NetEquityVisible As Boolean = showACI.ShowAIVGNNetEquity

                If blnForceSettle Then
                    NetEquityVisible = True
                End If

                col = New GridColumn("NetEquity", NetEquityDisplay, 10, FormatType.[String], "", NetEquityVisible, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                ' Greek columns keep the per-view visibility flags; only their header varies with
                ' Config.ApplyWeight through index_Delta.
                col = New GridColumn("NetDelta", DeltaDisplay(index_Delta), 10, FormatType.[String], "", showACI.ShowAcctInvStrikeNetDelta, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                col = New GridColumn("NetExpiryDelta", ExpiryDeltaDisplay(index_Delta), 10, FormatType.[String], "", showACI.ShowAcctInvStrikeNetExpiryDelta, 65)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                col = New GridColumn("NetVega", VegaDisplay(index_Delta), 10, FormatType.[String], "", showACI.ShowAcctInvStrikeNetVegaDollars, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                col = New GridColumn("NetGamma", GammaDisplay(index_Delta), 10, FormatType.[String], "", showACI.ShowAcctInvStrikeNetGamma, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                col = New GridColumn("NetTheta", ThetaDisplay(index_Delta), 10, FormatType.[String], "", showACI.ShowAcctInvStrikeNetThetaDollars, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                col = New GridColumn("NetOEV", OEVDisplay(index_Delta), 10, FormatType.[String], "", showACI.ShowAcctInvStrikeNetOEV, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                col = New GridColumn("NetOEG", OEGDisplay(index_Delta), 10, FormatType.[String], "", showACI.ShowAcctInvStrikeNetOEG, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                col = New GridColumn("NetOET", OETDisplay(index_Delta), 10, FormatType.[String], "", showACI.ShowAcctInvStrikeNetOET, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                col = New GridColumn("NetDeltaVol", DeltaVolDisplay(index_Delta), 10, FormatType.[String], "", showACI.ShowAcctInvStrikeNetDeltaVol, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                col = New GridColumn("NetVegaVol", VegaVolDisplay(index_Delta), 10, FormatType.[String], "", showACI.ShowAcctInvStrikeNetVegaVolDollars, 50)
                col.Style.TextAlignment = TextAlignment.MiddleCenter
                cols.Add(col)

                ' Columns are replaced wholesale, so each call fully resets the layout rather than
                ' adding to an earlier one.
                Grid.ClearColumns()
                Grid.AddColumns(cols.ToArray())
                ' Rows are ordered by slot 4 (SortValue) ascending, so the order within groups
                ' comes from the GroupRow's sort value rather than from the visible Expiry or
                ' Strike columns.
                Grid.SortColumn(SortIDCol, SortDirection.Ascending, False)

                ' Points find lookups at data slot 1, which OnGetRowData fills with the row's
                ' UpdateID.
                Grid.SetFindDataIndex(1)
                Grid.GroupMode = GroupMode.OnTopBold
                ' Grouping is switched on for both group columns after they are added to the grid.
                cUndGroupCol.IsGrouped = True
                cUndGroupCol2.IsGrouped = True

                ' The classic theme gets a fixed gray Net column; other themes take the notice
                ' display background so the column stays distinct.
                If Theme.Instance.IsClassicTheme() Then
                    netCol.Style.BackColor = Color.Gainsboro
                Else
                    netCol.Style.BackColor = Theme.Instance.Styles.NoticeDisplay.BackColor
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                ' Always runs, pairing with BeginUpdate even when building the columns throws.
                Grid.EndUpdate()
            End Try

        End Sub

        ''' <summary>
        ''' Appends one object array per supported group to reportrowdata and replaces
        ''' reportrowdataex with the unsupported groups; if the grid is missing or disposed, neither
        ''' argument is touched. Timing is traced when the call is slow.
        ''' </summary>
        Public Overrides Sub OnGetRowData(ByRef reportrowdata As System.Collections.Generic.List(Of Object()), ByRef reportrowdataex As System.Collections.Generic.IEnumerable(Of ExclusionRow))

            Try

                ' Checkpoints A to D below record elapsed time per stage into dvals, which is only
                ' written out if the total exceeds 10 ms.
                Dim pt As New PerformanceTimer(True)
                Dim dvals As New List(Of String)

                ' Skips all work once the report's grid is gone, so a disposed report yields no
                ' rows.
                If Grid IsNot Nothing AndAlso Not IsDisposed Then

                    Dim tdt As AnalyzerFormConfig.TypeOfTradeData = Config.TradeDataType

                    ' Joins each net position to its market, that market's underlying and its
                    ' account; the group join looks up the market itself for futures or the
                    ' underlying market for options, falling back to a default MarketInfo. Greeks
                    ' and support status are computed per position at this level.
                    Dim pnl = (
                        From n In D.NetPos
                        Join m In D.Markets
                        On n.MarketID Equals m.MarketID
                        Join u In D.UndMarkets
                        On m.UndMarketID Equals u.uMarketID
                        Join a In D.Accounts
                        On n.AccountID Equals a.AccountID
                        Group Join grp_m In D.Markets
                        On If(m.FutureOption = OptionsMath.FutureOptionType.Future, m.MarketID, u.uMarketID) Equals grp_m.MarketID
                        Into mg = Group
                        From undfutm In mg.DefaultIfEmpty(MarketInfo.CreateDefaultInfo())
                        Select a.AccountID,
                            a.AccountNumber,
                            Market = m,
                            Und = u,
                            NetPos = n,
                            Greeks = GreekResults.CreateGreekResults(m, u, n, Config),
                            Supported = RecordSupported.CreateRecordSupported(a, m))

                    ' pnl is a deferred LINQ query, so this checkpoint measures query construction
                    ' only; the joins and GreekResults creation actually run when gbq and
                    ' reportrowdataex are enumerated.
                    dvals.Add(String.Format("A: {0:#,###,##0.0}ms", pt.StopMilliseconds()))

                    ' Groups positions into one bucket per underlying, contract, expiry, last
                    ' trading date, strike, future/option type and support status, then keeps only
                    ' supported buckets. Example: a call at net 5 and a put at net -3 on the same
                    ' strike give Calls 5, Puts -3, Net 2.
                    Dim gbq = (From q In pnl
                               Group By q.Und,
                               q.Market.Contract,
                               q.Market.Expiry,
                               q.Market.LastTradingDate,
                               q.Market.StrikeDisplay,
                               q.Market.StrikeCash,
                               q.Market.FutureOption,
                               q.Supported
                               Into Group) _
                                                                 .Where(Function(a) (a.Supported.IsNotSupported = False)) _
                                                                 .Select(Function(a) New GroupRow(a.Contract,
                                                                                                  a.Expiry,
                                                                                                  a.LastTradingDate,
                                                                                                  a.StrikeDisplay,
                                                                                                  a.StrikeCash,
                                                                                                  a.Group.Sum(Function(c) If(c.Market.CallPut = OptionsMath.CallPutType.Call, c.NetPos.GetNet(Config), 0)),
                                                                                                  a.Group.Sum(Function(p) If(p.Market.CallPut = OptionsMath.CallPutType.Put, p.NetPos.GetNet(Config), 0)),
                                                                                                  a.Group.Sum(Function(n) n.NetPos.GetNet(Config)),
                                                                                                  a.Und,
                                                                                                  a.Group.Aggregate(New GreekResults(a.FutureOption), Function(v, acc) GreekResults.Sum(acc.Greeks, v)),
                                                                                                  a.Supported
                                                                                                  ))

                    dvals.Add(String.Format("B: {0:#,###,##0.0}ms", pt.StopMilliseconds()))

                    ' Unsupported positions are regrouped without strike or trading date, so each
                    ' contract and expiry yields one exclusion row rather than one per strike;
                    ' Distinct then drops equal MarketExclusionRow values. The result stays
                    ' deferred until the caller enumerates it.
                    reportrowdataex = (From q In pnl
                                       Group By q.Und,
                                           q.Market.Contract,
                                           q.Market.Expiry,
                                           q.Market.FutureOption,
                                           q.Supported
                                           Into Group) _
                                                         .Where(Function(a) (a.Supported.IsNotSupported)) _
                                                         .Select(Function(a) New MarketExclusionRow(a.Contract, a.Expiry, a.Und, a.Supported, GetAnalyzerSeriesProfileInfo(a.Contract, a.Expiry, Nothing))) _
                                                         .Distinct()

                    dvals.Add(String.Format("C: {0:#,###,##0.0}ms", pt.StopMilliseconds()))

                    ' Enumerating gbq here is what actually executes the pnl joins and the greek
                    ' aggregation for supported rows.
                    For Each g In gbq
                        ' Slot order must match the column data indexes set in OnInitGrid: 0
                        ' GroupRow, 1 UpdateID, 2 and 3 group keys, 4 sort value, 5 expiry, 6
                        ' strike cash, 7 calls, 8 puts, 9 net, 10 greeks, 11 support detail.
                        Dim RowData() As Object = {
                            g, g.UpdateID, g.GroupID, g.GroupID2, g.SortValue, g.ExpiryDate, g.StrikeCash, g.Calls, g.Puts, g.Net, g.Greeks, g.Supported.Detail
                        }
                        reportrowdata.Add(RowData)
                    Next
                    dvals.Add(String.Format("D: {0:#,###,##0.0}ms", pt.StopMilliseconds()))
                End If

                ' Total time picks the trace category: e.g. 250 ms is logged as Warning, 1500 ms
                ' as Error, 50 ms under T4Screen, and 10 ms or less is not logged.
                Dim duration As Decimal = pt.StopMilliseconds
                If duration > 1000 Then
                    Trace.WriteLine(String.Format("AccountInventoryReport::OnGetRowData duration: {0:#,###,##0.0}ms, Details: {1}, Stats: {2}", duration, String.Join(", ", dvals), D.Stats), "Error")
                ElseIf duration > 100 Then
                    Trace.WriteLine(String.Format("AccountInventoryReport::OnGetRowData duration: {0:#,###,##0.0}ms, Details: {1}, Stats: {2}", duration, String.Join(", ", dvals), D.Stats), "Warning")
                ElseIf duration > 10 Then
                    Trace.WriteLine(String.Format("AccountInventoryReport::OnGetRowData duration: {0:#,###,##0.0}ms, Details: {1}, Stats: {2}", duration, String.Join(", ", dvals), D.Stats), "T4Screen")
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub


        ''' <summary>
        ''' Draws the group header itself, using the GroupRow of the header's first member row:
        ''' level 0 shows the underlying and its strategy, and level 1 shows the future or the
        ''' option series with expiry and profile info.
        ''' </summary>
        Public Overrides Sub OnGridCustomDrawGroupRow(sender As Object, e As CustomDrawGroupRowEventArgs)

            Try
                e.DrawGroupRowBackgroundAndBorders()
                e.DrawExpandCollapseGlyph()
                ' Every brush and the string format are disposed by nested Using blocks, including
                ' when drawing throws.
                Using sf As New StringFormat(StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap)
                    Using sbrush As New SolidBrush(Theme.Instance.Styles.GridAlternateGroupRowDisplay.FontColor)
                        Using backbrush As New SolidBrush(Theme.Instance.Styles.GridAlternateGroupRowDisplay.BackColor)
                            Using sbrush2 As New SolidBrush(Theme.Instance.Styles.GridGroupRowDisplay.FontColor)
                                Using backbrush2 As New SolidBrush(Theme.Instance.Styles.GridGroupRowDisplay.BackColor)
                                    sf.Trimming = StringTrimming.None
                                    sf.Alignment = StringAlignment.Near
                                    sf.LineAlignment = StringAlignment.Center

                                    ' Rows in one group share the header fields read below, so the
                                    ' first row is enough; an empty group draws only the
                                    ' background and glyph.
                                    Dim rows() As GridRow = e.GetGroupRows()

                                    ' Text area starts right of the expand glyph: e.g. bounds X 0,
                                    ' width 400 and a collapse area with right edge 20, width 20
                                    ' give a rectangle from X 20, 380 wide.
                                    Dim rect As New Rectangle(e.CollapseAreaRect.Right, e.BoundingRect.Y, e.BoundingRect.Width - e.CollapseAreaRect.Width, e.BoundingRect.Height)
                                    Dim g As GroupRow

                                    If rows.Length > 0 Then
                                        Dim firstrow As GridRow = rows(0)
                                        ' Slot 0 of every row array holds the GroupRow; any other
                                        ' object leaves the header with only the default
                                        ' background and glyph.
                                        g = TryCast(firstrow.RowData(0), GroupRow)
                                        If g IsNot Nothing Then
                                            ' Underlying header uses the alternate group-row
                                            ' colours and appends "- " plus the strategy name only
                                            ' when the strategy is not None.
                                            If e.GroupLevel = 0 Then
                                                Dim stringundstrategy As String = ""
                                                If g.UndStrategyType <> StrategyType.None Then
                                                    stringundstrategy = "- " & g.UndStrategyType.ToString
                                                End If
                                                e.Graphics.FillRectangle(backbrush, rect)
                                                e.Graphics.DrawString(String.Format("{0} ({1}) {2}", g.UndContractDescription, g.UndContractID, stringundstrategy), Grid.Font, sbrush, rect, sf)
                                                e.Handled = True
                                            ElseIf e.GroupLevel = 1 Then
                                                e.Graphics.FillRectangle(backbrush2, rect)
                                                If g.FutureOption = OptionsMath.FutureOptionType.Future Then
                                                    ' The type label is localized by using the
                                                    ' FutureOption name as the resource key.
                                                    e.Graphics.DrawString(String.Format("{0} - {1} ({2})", ResourceManager.GetResourceString(Me.[GetType](), g.FutureOption.ToString), g.UndContractDescription, g.UndContractID),
                                                                          Grid.Font, sbrush2, rect, sf)
                                                    e.Handled = True
                                                ElseIf g.FutureOption = OptionsMath.FutureOptionType.Option Then

                                                    Dim seriesdescstring As String
                                                    ' Profile info is built from contract and expiry
                                                    ' together with the applied futures ticks display
                                                    ' from the summed greeks, so the header reflects the
                                                    ' group's aggregated result.
                                                    seriesdescstring = GetAnalyzerSeriesProfileInfo(g.Contract, g.ExpiryDate, g.Greeks.AppliedFuturesTicksDisplay)

                                                    Dim sExpiryDateDisplay As String = GetExpiryDateDisplay(g.ExpiryDate)
                                                    e.Graphics.DrawString(String.Format("{0} - {1} ({2}) {3} ({4})", ResourceManager.GetResourceString(Me.[GetType](), g.FutureOption.ToString), g.ContractDescription, g.ContractID, sExpiryDateDisplay, seriesdescstring),
                                                                          Grid.Font, sbrush2, rect, sf)
                                                    e.Handled = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

        End Sub


        ''' <summary>
        ''' Supplies cell text by column name for GroupRow rows: unsupported rows are blanked except
        ''' for Details; price and greek columns are rendered from the GreekResults in slot 10;
        ''' columns not listed keep the grid's own formatting.
        ''' </summary>
        Public Overrides Sub OnGridCustomFormatCellDisplayText(sender As Object, e As CustomFormatTextEventArgs)
            Try

                Dim g As GroupRow = TryCast(e.Row.RowData(0), GroupRow)
                If g IsNot Nothing Then

                    ' Blanks every column of an unsupported row so no partial figures appear; only
                    ' a Details column shows the reason.
                    If g.Supported.IsNotSupported Then

                        If e.Column.Name = "Details" Then
                            e.FormattedValue = g.Supported.Detail
                        Else
                            e.FormattedValue = ""
                        End If

                    Else

                        Select Case e.Column.Name

                            Case "Details"
                                If g.Supported.IsNotSupported Then
                                    e.FormattedValue = g.Supported.Detail
                                Else
                                    e.FormattedValue = ""
                                End If

                            ' Futures have no call or put split, so both cells are emptied;
                            ' options keep the default formatting of slots 7 and 8.
                            Case "Call", "Put"
                                If g.FutureOption = OptionsMath.FutureOptionType.Future Then
                                    e.FormattedValue = ""
                                End If

                            ' Replaces the numeric StrikeCash value with the market's own strike
                            ' display string.
                            Case "Strike"
                                e.FormattedValue = g.StrikeDisplay

                            ' Only futures show their expiry in the cell; for options the expiry
                            ' already appears in the level 1 group header, so the cell is blank.
                            Case "Expiry"
                                If g.FutureOption = OptionsMath.FutureOptionType.Future Then
                                    e.FormattedValue = GetExpiryDateDisplay(g.ExpiryDate)
                                Else
                                    e.FormattedValue = ""
                                End If

                            ' Price, settle and equity columns use TryGetDisplay with the column
                            ' name as key, writing straight into FormattedValue.
                            Case "TheoPrice", "Settle", "SettleLessTheoSettle", "SettleLessTheoSettlePL", "SettleLessTheoSettleNetPL", "NetEquity"
                                g.Greeks.TryGetDisplay(e.Column.Name, e.FormattedValue)

                            ' Greek and strike-distance columns use TryGetValueDisplay, keyed the
                            ' same way by column name.
                            Case "Volatility", "NetVega", "NetGamma", "NetTheta", "NetOEV", "NetOEG", "NetOET", "NetDeltaVol", "NetVegaVol",
                                "NetDelta", "NetExpiryDelta", "StrikeDistancePercentage", "StrikeStDevDTE", "StrikeStDev"
                                g.Greeks.TryGetValueDisplay(e.Column.Name, e.FormattedValue)
                        End Select

                    End If

                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Colours the Net cell by sign: positive uses the buy order font colour, negative the sell
        ''' colour, and zero keeps the default style.
        ''' </summary>
        Public Overrides Sub OnGridCustomCellStyle(sender As Object, e As CustomCellStyleEventArgs)
            Try
                Select Case e.Column.Name
                    Case "Net"
                        ' The value comes from the row slot given by the column's DataIndex, which
                        ' for Net is slot 9, the summed net quantity.
                        Dim v As Double? = CDbl(e.Row(e.Column.DataIndex))

                        If v.HasValue AndAlso v > 0 Then
                            e.Style.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
                        ElseIf v.HasValue AndAlso v < 0 Then
                            e.Style.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
                        End If
                End Select
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Always asks the base report to keep underlying market subscriptions, which this report
        ''' needs for its underlying and series headers.
        ''' </summary>
        Public Overrides Sub OnCheckUnderlyingSubscriptionsRequired(ByRef required As Boolean)
            required = True
        End Sub

        ''' <summary>
        ''' Returns a value about the hit row for a named request; the branch is chosen by the
        ''' runtime type of the value passed in (String, Integer or GreekResults). Value is
        ''' overwritten only when a match is found, otherwise the caller's value is left unchanged
        ''' and False is returned.
        ''' </summary>
        Public Overrides Function TryGetHitTestValue(Of T)(row As GridRow, col As GridColumn, name As String, ByRef value As T) As Boolean
            Dim found As Boolean = False

            Try
                If row IsNot Nothing Then

                    Dim rt As GroupRow = TryCast(row.RowData(0), GroupRow)
                    If rt IsNot Nothing Then

                        Dim fv As Object = value
                        ' value must be non-Nothing for GetType to work; a Nothing value throws,
                        ' the exception is traced and the function returns False.
                        If value.[GetType]().Equals(GetType(System.[String])) Then

                            Select Case name
                                ' Underlying identifiers are returned for a hit on any column of a
                                ' GroupRow.
                                Case "UndExchangeID_ContractWindow"
                                    fv = rt.UndExchangeID
                                    found = True
                                Case "UndContractID_ContractWindow"
                                    fv = rt.UndContractID
                                    found = True
                                Case "UndMarketID_ContractWindow"
                                    fv = rt.UndMarketID
                                    found = True
                                Case "UndMarketDescription_ContractWindow"
                                    fv = rt.UndMarketDescription
                                    found = True
                                Case "ExchangeID_ContractWindow"
                                    ' Series exchange and contract are returned only when the hit
                                    ' is on the Call or Put column.
                                    If col.Name = "Call" OrElse col.Name = "Put" Then
                                        fv = rt.ExchangeID
                                        found = True
                                    End If
                                Case "ContractID_ContractWindow"
                                    If col.Name = "Call" OrElse col.Name = "Put" Then
                                        fv = rt.ContractID
                                        found = True
                                    End If
                                ' Resolves the specific option market from exchange, contract,
                                ' expiry, the hit column's call/put side and the strike display;
                                ' e.g. a hit on Put returns the put's MarketID, while a hit on Net
                                ' finds no market and returns False.
                                Case "MarketID_ContractWindow", "MarketDescription_ContractWindow"
                                    Dim m As Market = Nothing
                                    Select Case col.Name
                                        Case "Call"
                                            m = GetMarket(rt.ExchangeID, rt.ContractID, rt.ExpiryDate, OptionsMath.CallPutType.Call, rt.StrikeDisplay)
                                        Case "Put"
                                            m = GetMarket(rt.ExchangeID, rt.ContractID, rt.ExpiryDate, OptionsMath.CallPutType.Put, rt.StrikeDisplay)
                                    End Select

                                    If m IsNot Nothing Then
                                        If name = "MarketID_ContractWindow" Then
                                            fv = m.MarketID
                                            found = True
                                        ElseIf name = "MarketDescription_ContractWindow" Then
                                            fv = m.Display.Description(True)
                                            found = True
                                        End If
                                    End If

                                ' Model builder and solver lookups answer only for option rows; a
                                ' future row returns False.
                                Case "ExchangeID_ModelBuilder", "ExchangeID_Solver"
                                    If rt.FutureOption = OptionsMath.FutureOptionType.Option Then
                                        fv = rt.ExchangeID
                                        found = True
                                    End If
                                Case "ContractID_ModelBuilder", "ContractID_Solver"
                                    If rt.FutureOption = OptionsMath.FutureOptionType.Option Then
                                        fv = rt.ContractID
                                        found = True
                                    End If
                                Case "MarketID_Solver"
                                    If rt.FutureOption = OptionsMath.FutureOptionType.Option Then
                                        Dim m As Market = Nothing
                                        Select Case col.Name
                                            Case "Call"
                                                m = GetMarket(rt.ExchangeID, rt.ContractID, rt.ExpiryDate, OptionsMath.CallPutType.Call, rt.StrikeDisplay)
                                            Case "Put"
                                                m = GetMarket(rt.ExchangeID, rt.ContractID, rt.ExpiryDate, OptionsMath.CallPutType.Put, rt.StrikeDisplay)
                                        End Select
                                        If m IsNot Nothing Then
                                            fv = m.MarketID
                                            found = True
                                        End If
                                    End If


                            End Select

                        ElseIf value.[GetType]().Equals(GetType(Integer)) Then

                            Select Case name
                                Case "Expiry_ModelBuilder"
                                    If rt.FutureOption = OptionsMath.FutureOptionType.Option Then
                                        fv = rt.ExpiryDate
                                        found = True
                                    End If
                            End Select

                        ElseIf value.[GetType]().Equals(GetType(GreekResults)) Then
                            fv = rt.Greeks
                            found = True
                        End If

                        ' fv starts as the caller's value, so the cast runs only after a branch
                        ' has stored a replacement in it.
                        If found Then
                            value = DirectCast(fv, T)
                        End If

                    End If

                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return found

        End Function

    End Class
End Namespace
