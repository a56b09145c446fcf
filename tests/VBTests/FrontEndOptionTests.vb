Imports System.Windows.Forms
Imports DALLEDEX
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2
Imports Xunit
Imports VBTests.FrontEndSession

''' <summary>
''' 019 (the front-end), option windows: the option strategy board, the call/put option board, the option
''' history, the FaST board, the options sheet and model management, against the stand-in's ES options
''' (calls and puts on ES Jun27, whose underlying is the ES Jun27 future) and its CL calendar spread.
''' </summary>
Public Class FrontEndOptionTests

    Private Shared Function Contract(ByVal poCore As Core, ByVal psExchange As String, ByVal psContract As String) As Contract
        Dim loContract As Contract = Nothing
        Assert.True(FrontEndSession.WaitFor(Function()
                                                loContract = poCore.Host.MarketData.GetContract(psExchange, psContract)
                                                Return loContract IsNot Nothing AndAlso loContract.Markets.Complete
                                            End Function), "contract " & psContract)
        Return loContract
    End Function

    Private Shared Function Grids(ByVal poControl As Control) As IEnumerable(Of DALLEDEX.T4Grid.T4Grid)
        Dim loOwn As IEnumerable(Of DALLEDEX.T4Grid.T4Grid) = If(TypeOf poControl Is DALLEDEX.T4Grid.T4Grid, {CType(poControl, DALLEDEX.T4Grid.T4Grid)}, {})
        Return loOwn.Concat(poControl.Controls.Cast(Of Control).SelectMany(Function(c) Grids(c)))
    End Function

    ''' <summary>The one window of the class the call opened, and its grid of that name.</summary>
    Private Shared Function OpenedGrid(ByVal psForm As String, ByVal psGrid As String, ByRef poForm As Form) As DALLEDEX.T4Grid.T4Grid
        Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms(psForm).Count = 1), "no " & psForm)
        poForm = FrontEndSession.OpenForms(psForm).Single()
        Dim loForm As Form = poForm
        Return FrontEndSession.OnUi(Function() Grids(loForm).Single(Function(g) g.Name = psGrid))
    End Function

    ''' <summary>The grid's rows as shown: each a map of column name to the text in its cell.</summary>
    Private Shared Function Shown(ByVal poGrid As DALLEDEX.T4Grid.T4Grid) As List(Of Dictionary(Of String, String))
        Return FrontEndSession.OnUi(Function() poGrid.Rows.VisibleRows.Select(Function(r) poGrid.Columns.Cast(Of DALLEDEX.T4Grid.GridColumn).ToDictionary(Function(c) c.Name, Function(c) r.GetCellDisplayValue(c))).ToList())
    End Function

    ''' <summary>The texts of a line of the options sheet (its name in column 0, its number in column 1).</summary>
    Private Shared Function SheetLine(ByVal poGrid As DALLEDEX.T4Grid.T4Grid, ByVal psLine As String) As List(Of String)
        Return Shown(poGrid).Single(Function(r) r("0") = psLine).Where(Function(c) c.Key <> "0" AndAlso c.Key <> "1").Select(Function(c) c.Value).ToList()
    End Function

    ''' <summary>The grid of a new options sheet on the ES expiries.</summary>
    Private Shared Function OpenedSheet(ByVal poCore As Core, ByRef poForm As Form) As DALLEDEX.T4Grid.T4Grid
        Dim loES As Contract = Contract(poCore, "CME_EqOp", "ES")
        FrontEndSession.OnUi(Sub() poCore.NewOptionSheetWindow(Nothing, loES.Expiries.ToList()))
        Return OpenedGrid("frmOptionSheet", "OptionsGrid", poForm)
    End Function

    Private Shared Function IsPrice(ByVal psText As String) As Boolean
        Dim ld As Decimal
        Return Decimal.TryParse(psText, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, ld) AndAlso ld > 0
    End Function

    Private Shared Sub CloseAll(ByVal psForm As String)
        For Each loForm As Form In FrontEndSession.OpenForms(psForm)
            FrontEndSession.OnUi(Sub() loForm.Close())
        Next
    End Sub

    ''' <summary>The strategy board lists the contract's strategy markets (CL's Jul27-Aug27 calendar spread) with their quotes.</summary>
    <Fact>
    Public Sub OptionStrategyBoard_ListsTheContractsStrategyMarketsWithTheirQuotes()
        Dim loCore As Core = FrontEndSession.Core
        Dim loCL As Contract = Contract(loCore, "NYMEX", "CL")
        Dim loForm As Form = Nothing
        FrontEndSession.OnUi(Sub() loCore.NewOptionBoardWindow(Nothing, loCL))
        Try
            Dim loGrid = OpenedGrid("frmOptionBoard", "pgMarkets", loForm)
            Assert.True(FrontEndSession.WaitFor(Function() Shown(loGrid).Any(Function(r) IsPrice(r("BestBidPrice")) AndAlso IsPrice(r("BestOfferPrice")))), "no quoted strategy row")
            Dim loRows = Shown(loGrid)
            ' One row: the spread; the two outright futures are no strategies.
            Assert.Single(loRows)
            Assert.True(CDec(loRows(0)("BestBidPrice")) < CDec(loRows(0)("BestOfferPrice")))
            Assert.Contains("Crude Oil", FrontEndSession.OnUi(Function() loForm.Text))
        Finally
            CloseAll("frmOptionBoard")
        End Try
    End Sub

    ''' <summary>
    ''' The call/put board shows one row a strike of the expiry, the call and the put of a strike side by side
    ''' with the quotes of the contract's quote feed and their settlements, and the underlying future's quote above.
    ''' </summary>
    <Fact>
    Public Sub CallPutBoard_PairsEachStrikesCallAndPutWithTheirQuotes()
        Dim loCore As Core = FrontEndSession.Core
        Dim loES As Contract = Contract(loCore, "CME_EqOp", "ES")
        Dim loForm As Form = Nothing
        FrontEndSession.OnUi(Sub() loCore.NewAdvancedOptionBoardWindow(Nothing, loES, "", ""))
        Try
            Dim loGrid = OpenedGrid("frmOptionBoardCallPut", "pgMarkets", loForm)
            Assert.True(FrontEndSession.WaitFor(Function() Shown(loGrid).Count = 3 AndAlso Shown(loGrid).All(Function(r) IsPrice(r("CallBestBidPrice")))), "strike rows without call quotes")
            Dim loRows = Shown(loGrid).OrderBy(Function(r) r("WordWrap")).ToList()
            Assert.Equal({"5000", "5250", "5600"}, loRows.Select(Function(r) r("WordWrap")).ToArray())
            Assert.Equal("M27", loRows(0)("ExpiryDate"))
            ' 5000 and 5250 have a call and a put; 5600 only a call.
            Assert.True(FrontEndSession.WaitFor(Function() IsPrice(Shown(loGrid).Single(Function(r) r("WordWrap") = "5250")("PutBestBidPrice"))), "no put quote at 5250")
            Assert.Equal("", loRows(2)("PutBestBidPrice"))
            Assert.True(CDec(loRows(0)("CallBestBidPrice")) > CDec(loRows(1)("CallBestBidPrice")) AndAlso CDec(loRows(1)("CallBestBidPrice")) > CDec(loRows(2)("CallBestBidPrice")), "a lower strike's call is worth more")
            ' The quoted markets have their settlements (what their net change is counted from).
            Assert.True(FrontEndSession.WaitFor(Function() loES.Markets.Item("XCME_EqOp ES (M27) C 5000").GetSettlement.DisplaySettlement.HasValue), "no settlement for the quoted call")
        Finally
            CloseAll("frmOptionBoardCallPut")
        End Try
    End Sub

    ''' <summary>The option history lists each trade of the contract's markets as it happens, an outright's with no spread mark.</summary>
    <Fact>
    Public Sub OptionHistory_ListsTheContractsTradesAsTheyHappen()
        Dim loCore As Core = FrontEndSession.Core
        Dim loES As Contract = Contract(loCore, "CME_EqOp", "ES")
        Dim loForm As Form = Nothing
        FrontEndSession.OnUi(Sub() loCore.NewOptionHistoryWindow(Nothing, loES, ""))
        Try
            Dim loGrid = OpenedGrid("frmContractHistory", "pgMarket", loForm)
            Assert.Contains("E-mini S&P 500 Options", FrontEndSession.OnUi(Function() loForm.Text))
            ' A buy at the 5600 call's offer trades.
            Dim loCall As Market = loES.Markets.Item("XCME_EqOp ES (M27) C 5600")
            Assert.True(FrontEndSession.WaitFor(Function() Not loCall.GetDepth.DisplayBestOffer.IsEmpty), "no offer")
            Dim loSubmit As OrderSubmit = loCore.Host.AccountData.OrderSubmit(DALLEDEX.OrderSource.Unknown)
            loSubmit.Add(loCore.Host.AccountData.Accounts("00000000-0000-0000-0000-000000001001"), loCall, DALLEDEX.BuySell.Buy, DALLEDEX.PriceType.Limit, DALLEDEX.TimeType.Normal, 1, loCall.GetDepth.DisplayBestOffer.Price)
            Assert.Equal(DALLEDEX.OrderSendResult.Success, loSubmit.Submit())
            Assert.True(FrontEndSession.WaitFor(Function() Shown(loGrid).Any(Function(r) r("Description").Contains("5600C"))), "no 5600 call trade listed")
            For Each loRow In Shown(loGrid)
                Assert.Equal("ES", loRow("ContractID"))
                Assert.Equal("CME_EqOp", loRow("ExchangeID"))
                Assert.Equal("", loRow("Type"))
                Assert.True(IsPrice(loRow("Price")) AndAlso CInt(loRow("Volume")) > 0)
            Next
        Finally
            CloseAll("frmContractHistory")
        End Try
    End Sub

    ''' <summary>The FaST board ranks a quote snapshot of every option market of the contract.</summary>
    <Fact>
    Public Sub FastBoard_ShowsASnapshotRowForEveryOptionMarket()
        Dim loCore As Core = FrontEndSession.Core
        Dim loES As Contract = Contract(loCore, "CME_EqOp", "ES")
        Dim loForm As Form = Nothing
        FrontEndSession.OnUi(Sub() loCore.NewFastBoardWindow(Nothing, loES))
        Try
            Dim loGrid = OpenedGrid("frmFastBoard", "pgRanking", loForm)
            Assert.True(FrontEndSession.WaitFor(Function() Shown(loGrid).Count = 5 AndAlso Shown(loGrid).All(Function(r) IsPrice(r("Bid")) AndAlso IsPrice(r("Offer")))), "no quoted snapshot rows")
            Assert.Equal({"M27 5000C", "M27 5000P", "M27 5250C", "M27 5250P", "M27 5600C"}, Shown(loGrid).Select(Function(r) r("MarketDescription").Substring(r("MarketDescription").IndexOf("M27"))).OrderBy(Function(s) s).ToArray())
            Assert.All(Shown(loGrid), Sub(r) Assert.True(CDec(r("Bid")) < CDec(r("Offer"))))
            ' Each option priced from the underlying future's book and the contract's skew, which the board holds
            ' itself: a positive theo, the calls' falling as the strike rises, a call's delta between 0 and 1, a put's below 0.
            Assert.True(FrontEndSession.WaitFor(Function() Shown(loGrid).All(Function(r) r("Theo") <> "" AndAlso r("Delta") <> "")), "no theoretical values")
            Dim loRows = Shown(loGrid).OrderBy(Function(r) r("MarketDescription")).ToList()
            Assert.All(loRows, Sub(r) Assert.True(CDec(r("Theo")) > 0, r("MarketDescription") & " theo " & r("Theo")))
            Dim loCalls = loRows.Where(Function(r) r("MarketDescription").EndsWith("C")).ToList()
            Assert.True(CDec(loCalls(0)("Theo")) > CDec(loCalls(1)("Theo")) AndAlso CDec(loCalls(1)("Theo")) > CDec(loCalls(2)("Theo")))
            Assert.All(loCalls, Sub(r) Assert.InRange(CDec(r("Delta")), 0D, 1D))
            Assert.All(loRows.Except(loCalls), Sub(r) Assert.InRange(CDec(r("Delta")), -1D, 0D))
        Finally
            CloseAll("frmFastBoard")
        End Try
    End Sub

    ''' <summary>A FaST view hides the rows a configured filter does not pass, and shows them again when they pass.</summary>
    <Fact>
    Public Sub FastBoardView_HidesTheRowsAFilterDoesNotPass()
        Dim loCore As Core = FrontEndSession.Core
        Dim loES As Contract = Contract(loCore, "CME_EqOp", "ES")
        Dim loForm As Form = Nothing
        FrontEndSession.OnUi(Sub() loCore.NewFastBoardWindow(Nothing, loES))
        ' The shared settings host (Friend to the program) holds the views; the board shows the default one.
        Dim loHost As Object = GetType(Core).Assembly.GetType("DALLEDEX.T4Screen2.Settings.SharedSettingsHost").GetField("Instance").GetValue(Nothing)
        Dim loView As FastBoard.Config.ViewConfig = FrontEndSession.OnUi(Function() CType(loHost.FASTViews.GetView(""), FastBoard.Config.ViewConfig))
        Try
            Dim loGrid = OpenedGrid("frmFastBoard", "pgRanking", loForm)
            Assert.True(FrontEndSession.WaitFor(Function() Shown(loGrid).Count = 5), "no snapshot rows")
            Dim lfFilter = Sub(pdValue As Double)
                               FrontEndSession.OnUi(Sub()
                                                        loView.Filter1.Filter = modOptions.FastFilterSortType.BidVolume
                                                        Dim loEditor = CType(loView.Filter1.FilterEditor, FastBoard.Config.AbsFilterEditor)
                                                        loEditor.FOperator = modOptions.FastFilterOperator.GreaterThanOrEqualTo
                                                        loEditor.Value = pdValue
                                                        loHost.RaiseSharedSettingsChanged(New OptionSheet.EventArgs.SharedSettingsChangedEventArgs(DALLEDEX.T4Screen2.Settings.SharedSettingsChangedCategory.FastBoardViews, ""))
                                                    End Sub)
                           End Sub
            ' No bid is a million lots: every row is left out.
            lfFilter(1000000)
            Assert.True(FrontEndSession.WaitFor(Function() Shown(loGrid).Count = 0), "rows shown that fail the filter")
            ' Every bid is at least one lot.
            lfFilter(1)
            Assert.True(FrontEndSession.WaitFor(Function() Shown(loGrid).Count = 5), "rows left out that pass the filter")
        Finally
            FrontEndSession.OnUi(Sub() loView.Filter1.Filter = modOptions.FastFilterSortType.Undefined)
            CloseAll("frmFastBoard")
        End Try
    End Sub

    ''' <summary>The FaST board's snapshot manager raises no row as updated after the row's contract was removed in the same batch.</summary>
    <Fact>
    Public Sub FastBoardSnapshot_RaisesNoUpdateForARowRemovedInTheSameBatch()
        Dim loES As Contract = Contract(FrontEndSession.Core, "CME_EqOp", "ES")
        Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim loType As Type = GetType(Core).Assembly.GetType("DALLEDEX.T4Screen2.FastBoard.Snapshot.SnapshotManager")
        Dim loManager As IDisposable = CType(Activator.CreateInstance(loType, True), IDisposable)
        ' Its queue thread is stopped, so the batch below is the only one it runs.
        CType(loType.GetField("moSnapshotQueue", Hidden).GetValue(loManager), IDisposable).Dispose()
        Dim loUpdated As New List(Of Object), loRemoved As New List(Of Object)
        Dim lfUpdated As Action(Of IList) = Sub(l) loUpdated.AddRange(l.Cast(Of Object))
        Dim lfRemoved As Action(Of IList) = Sub(l) loRemoved.AddRange(l.Cast(Of Object))
        loType.GetEvent("DataUpdate").AddEventHandler(loManager, [Delegate].CreateDelegate(loType.GetEvent("DataUpdate").EventHandlerType, lfUpdated.Target, lfUpdated.Method))
        loType.GetEvent("DataRemoved").AddEventHandler(loManager, [Delegate].CreateDelegate(loType.GetEvent("DataRemoved").EventHandlerType, lfRemoved.Target, lfRemoved.Method))
        ' The contract is added, an RFQ for one of its markets makes a row, and the contract is removed.
        Dim loBatch As New List(Of Object) From {Activator.CreateInstance(loType.GetNestedType("SnapshotAddContract", Reflection.BindingFlags.NonPublic), loES),
                                                 Activator.CreateInstance(loType.GetNestedType("SnapshotRFQ", Reflection.BindingFlags.NonPublic), loES.Markets.Cast(Of Market).First(), Date.Now),
                                                 Activator.CreateInstance(loType.GetNestedType("SnapshotRemoveContract", Reflection.BindingFlags.NonPublic), loES)}
        Try
            loType.GetMethod("OnSnapshotQueue", Hidden).Invoke(loManager, {loBatch})
            Assert.Equal(1, loRemoved.Count)
            Assert.Empty(loUpdated)
        Finally
            loManager.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Disposed while a contract is still queued to be added, the FaST board's snapshot manager leaves no contract
    ''' subscribed to it: the one added during the dispose is removed too.
    ''' </summary>
    <Fact>
    Public Sub FastBoardSnapshot_DisposeRemovesAContractStillQueuedToBeAdded()
        Dim loES As Contract = Contract(FrontEndSession.Core, "CME_EqOp", "ES")
        Dim loCL As Contract = Contract(FrontEndSession.Core, "NYMEX", "CL")
        Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim loType As Type = GetType(Core).Assembly.GetType("DALLEDEX.T4Screen2.FastBoard.Snapshot.SnapshotManager")
        Dim loManager As IDisposable = CType(Activator.CreateInstance(loType, True), IDisposable)
        Dim loQueue = CType(loType.GetField("moSnapshotQueue", Hidden).GetValue(loManager), DALLEDEX.EventQueueLockFreeThread(Of Object))
        ' The queue thread's first update (CL's) waits there until the dispose has begun to end the queue, so the
        ' ES options' add is still queued when the dispose starts.
        Dim loBusy As New Threading.ManualResetEventSlim(False)
        Dim lfUpdated As Action(Of IList) = Sub(l)
                                                If loBusy.IsSet Then Exit Sub
                                                loBusy.Set()
                                                Dim ldEnd As Date = Date.UtcNow.AddSeconds(20)
                                                Do Until CBool(Member(loQueue, "mbQuit")) OrElse Date.UtcNow > ldEnd
                                                    Threading.Thread.Sleep(10)
                                                Loop
                                            End Sub
        loType.GetEvent("DataUpdate").AddEventHandler(loManager, [Delegate].CreateDelegate(loType.GetEvent("DataUpdate").EventHandlerType, lfUpdated.Target, lfUpdated.Method))
        loType.GetMethod("AddContract").Invoke(loManager, {loCL})
        loQueue.Enqueue(Activator.CreateInstance(loType.GetNestedType("SnapshotRFQ", Reflection.BindingFlags.NonPublic), loCL.Markets.Cast(Of Market).First(), Date.Now))
        Assert.True(loBusy.Wait(20000), "no update")
        loType.GetMethod("AddContract").Invoke(loManager, {loES})
        loManager.Dispose()
        For Each loContract As Contract In {loCL, loES}
            Dim loHandlers = CType(Member(loContract, "ContractQuoteEvent"), [Delegate])
            Assert.False(loHandlers IsNot Nothing AndAlso loHandlers.GetInvocationList().Any(Function(d) d.Target Is loManager), loContract.ContractID & " is still subscribed")
        Next
    End Sub

    ''' <summary>
    ''' Model Management fits the expiry's skew to the implied volatilities (007's model) of the live option prices:
    ''' "Fit All - Live" puts a knot at each strike, Apply keeps it in the contract's trade series, and the FaST
    ''' board prices each option from it. The underlying future's price comes from the call/put board open on the contract.
    ''' </summary>
    <Fact>
    Public Sub ModelManagement_FitsTheSkewToTheLiveImpliedVolatilities()
        Dim loCore As Core = FrontEndSession.Core
        Dim loES As Contract = Contract(loCore, "CME_EqOp", "ES")
        Dim loBoard As Form = Nothing
        Dim loForm As Form = Nothing
        FrontEndSession.OnUi(Sub() loCore.NewAdvancedOptionBoardWindow(Nothing, loES, "", ""))
        Try
            OpenedGrid("frmOptionBoardCallPut", "pgMarkets", loBoard)
            Dim loExpiry As ContractExpiry = Nothing
            Assert.True(FrontEndSession.WaitFor(Function() loES.Expiries.TryGetFirstExpiry(loExpiry) AndAlso Not loExpiry.UnderlyingMarket.GetDepth.DisplayBestBid.IsEmpty), "no underlying quote")
            FrontEndSession.OnUi(Sub() loCore.NewModelBuilder(loES, Nothing, ProfileUseType.ModelBuilder))
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms("frmModelBuilder2").Count = 1), "no model management window")
            loForm = FrontEndSession.OpenForms("frmModelBuilder2").Single()
            Assert.Equal("Model Management - E-mini S&P 500 Options", FrontEndSession.OnUi(Function() loForm.Text))
            Assert.True(FrontEndSession.WaitFor(Function() loES.Markets.Cast(Of Market).All(Function(m) Not m.GetDepth.DisplayBestBid.IsEmpty)), "no option quotes")

            ' The button's own action (a grid button of the settings panel), then Apply.
            Dim loButton As Object = loForm.GetType().GetProperty("FitAllElectronicButton").GetValue(loForm)
            Dim loEditor As Object = loButton.GetType().GetProperty("ButtonEditor", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(loButton)
            Dim loAction = CType(loEditor.GetType().GetField("mAction", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(loEditor), Action)
            Dim loApply As Control = FrontEndSession.OnUi(Function() loForm.Controls.Find("bbApply", True).Single())
            FrontEndSession.OnUi(Sub()
                                     loAction()
                                     GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(loApply, {EventArgs.Empty})
                                 End Sub)

            Dim loProfile As VolatilityProfileBase = Nothing
            Assert.True(loES.TradeSeries.TryGetProfile(loExpiry.ExpiryDate, loProfile))
            ' One knot a strike: the 5000 and 5250 puts (below the future) and the 5600 call, each at its implied volatility.
            Dim loKnots = loProfile.Config.Knots
            Assert.Equal(3, loKnots.Count)
            Assert.All(loKnots.Values, Sub(k) Assert.InRange(k.Volatility, 0.01, 1.0))
            Assert.Equal(3, loKnots.Values.Select(Function(k) k.Volatility).Distinct().Count())

            ' The FaST board's theoretical value of each option comes from the fitted curve: near the market's price.
            Dim loFast As Form = Nothing
            FrontEndSession.OnUi(Sub() loCore.NewFastBoardWindow(Nothing, loES))
            Dim loGrid = OpenedGrid("frmFastBoard", "pgRanking", loFast)
            Assert.True(FrontEndSession.WaitFor(Function() Shown(loGrid).Count = 5 AndAlso Shown(loGrid).All(Function(r) r("Theo") <> "" AndAlso IsPrice(r("Bid")))), "no theoretical values")
            For Each loRow In Shown(loGrid)
                Dim ldMid As Decimal = (CDec(loRow("Bid")) + CDec(loRow("Offer"))) / 2
                Assert.InRange(CDec(loRow("Theo")), ldMid * 0.8D - 1, ldMid * 1.2D + 1)
            Next
            ' The options sheet's theoretical values (its view for a user with the ANTS1 role) come from the fitted curve too.
            Dim loSheet As Form = Nothing
            FrontEndSession.OnUi(Sub() loCore.NewOptionSheetWindow(Nothing, loES.Expiries.ToList()))
            Dim loSheetGrid = OpenedGrid("frmOptionSheet", "OptionsGrid", loSheet)
            Assert.True(FrontEndSession.WaitFor(Function() Shown(loSheetGrid).Any(Function(r) r("0") = "theo_c") AndAlso SheetLine(loSheetGrid, "theo_c").Where(Function(v) v <> "").Count() = 3 AndAlso
                                                           SheetLine(loSheetGrid, "bidprice_c").Where(Function(v) IsPrice(v)).Count() = 3), "no theoretical values on the sheet")
            Dim loTheos = SheetLine(loSheetGrid, "theo_c").Where(Function(v) v <> "").ToList()
            Dim loBids = SheetLine(loSheetGrid, "bidprice_c").Where(Function(v) IsPrice(v)).ToList()
            For i As Integer = 0 To 2
                Assert.InRange(CDec(loTheos(i)), CDec(loBids(i)) * 0.8D - 1, CDec(loBids(i)) * 1.2D + 1)
            Next
        Finally
            CloseAll("frmOptionSheet")
            CloseAll("frmFastBoard")
            CloseAll("frmModelBuilder2")
            CloseAll("frmOptionBoardCallPut")
        End Try
    End Sub

    ''' <summary>
    ''' Model Management's + (add series) makes a series of the user's own, which the user may edit (the auto
    ''' series is read-only): "Fit All - Live" fits it, Trade Series and Apply make it the contract's trade
    ''' series, and the options sheet open on the contract takes it, its theoretical values near the market.
    ''' </summary>
    <Fact>
    Public Sub ModelManagement_AddsASeriesThatIsFittedAndTradedOnTheSheet()
        Dim loCore As Core = FrontEndSession.Core
        Dim loES As Contract = Contract(loCore, "CME_EqOp", "ES")
        Dim loForm As Form = Nothing
        Dim loSheetGrid = OpenedSheet(loCore, loForm)
        Dim loController As Object = FrontEndSession.Member(FrontEndSession.OnUi(Function() loSheetGrid.Parent), "moGridController")
        Dim loSeries As ModelSeriesBase = Nothing
        Dim loCulture As Globalization.CultureInfo = FrontEndSession.OnUi(Function() Threading.Thread.CurrentThread.CurrentCulture)
        Dim loDefaultCulture As Globalization.CultureInfo = Globalization.CultureInfo.DefaultThreadCurrentCulture
        Try
            Assert.True(FrontEndSession.WaitFor(Function() SheetLine(loSheetGrid, "bidprice_c").Where(Function(v) IsPrice(v)).Count() = 3 AndAlso
                                                           loES.Expiries.First().UnderlyingMarket.GetDepth.DisplayBestBid.Price.HasValue), "no quotes")
            FrontEndSession.OnUi(Sub() loCore.NewModelBuilder(loES, Nothing, ProfileUseType.ModelBuilder))
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms("frmModelBuilder2").Count = 1), "no model management window")
            Dim loBuilder As Form = FrontEndSession.OpenForms("frmModelBuilder2").Single()
            FrontEndSession.OnUi(Sub() CType(FrontEndSession.Member(loBuilder, "btnSeriesAdd"), ToolStripItem).PerformClick())
            loSeries = FrontEndSession.OnUi(Function() CType(FrontEndSession.Member(loBuilder, "SelectSeries"), ModelSeriesBase))
            Assert.IsType(Of ModelSeriesManual)(loSeries)
            Assert.Equal(loCore.Host.UserData.MasterUser.Firm, loSeries.Firm)
            Assert.False(FrontEndSession.OnUi(Function() CBool(CType(FrontEndSession.Member(loBuilder, "IsSeriesReadOnly"), Reflection.MethodInfo).Invoke(loBuilder, {loSeries}))))

            Dim loFit = CType(FrontEndSession.Member(FrontEndSession.Member(loBuilder, "FitAllElectronicButton"), "ButtonEditor").GetType().GetField("mAction", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(FrontEndSession.Member(FrontEndSession.Member(loBuilder, "FitAllElectronicButton"), "ButtonEditor")), Action)
            FrontEndSession.OnUi(Sub()
                                     loFit()
                                     loBuilder.GetType().GetProperty("TradeSeries").SetValue(loBuilder, True)
                                     GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(loBuilder.Controls.Find("bbApply", True).Single(), {EventArgs.Empty})
                                 End Sub)
            Assert.Equal(loSeries.SeriesID, loES.TradeSeries.SeriesID)
            Assert.True(FrontEndSession.WaitFor(Function() CType(FrontEndSession.Member(loController, "Profile"), VolatilityProfileBase).Series.SeriesID = loSeries.SeriesID), "the sheet keeps its series")
            Assert.Equal(3, CType(FrontEndSession.Member(loController, "Profile"), VolatilityProfileBase).Config.Knots.Count)
            ' Its theos near the market: the puts (the strikes below the future, which the fit reads) by their bids.
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    Dim loTheo = Shown(loSheetGrid).Single(Function(r) r("0") = "theo_p")
                                                    Dim loBid = Shown(loSheetGrid).Single(Function(r) r("0") = "bidprice_p")
                                                    Dim loStrikes = loBid.Keys.Where(Function(k) k <> "1" AndAlso IsPrice(loBid(k))).ToList()
                                                    Return loStrikes.Count = 2 AndAlso loStrikes.All(Function(k) IsPrice(loTheo(k)) AndAlso Math.Abs(CDec(loTheo(k)) - CDec(loBid(k))) <= CDec(loBid(k)) * 0.2D + 1)
                                                End Function), "the sheet's put theos: " & String.Join(" ", SheetLine(loSheetGrid, "theo_p")) & " / bids " & String.Join(" ", SheetLine(loSheetGrid, "bidprice_p")))

            ' Export to Excel of a curve made by the crux method (its month given a float rate, so it is configured): its
            ' sheet keeps the futures price (which the import reads back) as well as the crux price. Exported under German
            ' settings (comma decimals), as a user there exports: on every thread, as the file is written on the UI thread
            ' after the snapshot comes in on another. The series' name, with a point and a comma, stays as the user gave it.
            Dim lsFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "FrontEndOptionTests_" & Guid.NewGuid().ToString("N") & ".xlsx")
            Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("de-DE")
            FrontEndSession.OnUi(Sub()
                                     Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                                     Dim loConfig As ProfileConfig = CType(FrontEndSession.Member(loBuilder, "moProfile"), VolatilityProfileBase).Config
                                     loConfig.FloatRate = 0.05D
                                     loConfig.KnotCreateMethod = KnotCreateMethodType.Crux
                                     loBuilder.GetType().GetProperty("SeriesName").SetValue(loBuilder, "Skew, Jun. 27")
                                     CType(FrontEndSession.Member(loBuilder, "btnExportSeriesToExcel"), ToolStripItem).PerformClick()
                                 End Sub)
            Dim loDialog As Form = Nothing
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    loDialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso f.Modal)
                                                    Return loDialog IsNot Nothing
                                                End Function), "no save dialog")
            ' As in the fill book's save: Save once the dialog has listed its folder.
            Dim loView As Control = FrontEndSession.OnUi(Function() FrontEndOrderTests.AllControls(loDialog).First(Function(c) c.GetType().Name = "MWFFileView"))
            Assert.True(CType(FrontEndSession.Member(FrontEndSession.Member(loView, "vfs"), "worker"), Threading.Thread).Join(20000), "the save dialog did not list its folder")
            FrontEndSession.OnUi(Sub()
                                     FrontEndOrderTests.AllControls(loDialog).First(Function(c) TypeOf c Is ComboBox AndAlso c.Text.StartsWith("[")).Text = lsFile
                                     FrontEndOrderTests.AllControls(loDialog).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Save").PerformClick()
                                 End Sub)
            ' The export ends with a message (Excel or Explorer cannot start here): closed once the workbook is written.
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    Dim loOpen = Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible AndAlso f.Modal AndAlso f IsNot loDialog).ToList()
                                                    loOpen.ForEach(Sub(f) f.Close())
                                                    Return IO.File.Exists(lsFile) AndAlso loOpen.Count = 0 AndAlso Not loDialog.Visible
                                                End Function), "no workbook written")
            Try
                Using loZip As New IO.Compression.ZipArchive(IO.File.OpenRead(lsFile))
                    Dim loCrux = loZip.Entries.Where(Function(e) e.FullName.StartsWith("xl/worksheets/")).Select(Function(e) New IO.StreamReader(e.Open()).ReadToEnd()).Where(Function(s) s.Contains(">Crux Price<")).ToList()
                    Assert.NotEmpty(loCrux)
                    Assert.All(loCrux, Sub(s) Assert.Contains(">Futures Price (Imported)<", s))
                    ' Its rows (the crux's row 5 is written before the curve's rows 3 and 4) are in ascending order, as Excel reads them.
                    Dim loNs As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
                    Assert.All(loCrux, Sub(s)
                                           Dim loRowNumbers = XDocument.Parse(s).Descendants(loNs + "row").Select(Function(r) CInt(r.Attribute("r"))).ToList()
                                           Assert.Equal(loRowNumbers.OrderBy(Function(n) n), loRowNumbers)
                                       End Sub)
                    ' The prices, volatilities and greeks are numbers in the file's own form (a decimal point).
                    Dim loNumbers = loCrux.SelectMany(Function(s) XDocument.Parse(s).Descendants(loNs + "c").Where(Function(c) CStr(c.Attribute("t")) = "n")).ToList()
                    Assert.Contains(loNumbers, Function(c) c.Value.Contains("."))
                    Assert.All(loNumbers, Sub(c) Assert.Matches("^-?[0-9]+(\.[0-9]+)?(E[-+][0-9]+)?$", c.Value))
                    Assert.Contains(loZip.Entries.Where(Function(e) e.FullName.StartsWith("xl/worksheets/")).Select(Function(e) New IO.StreamReader(e.Open()).ReadToEnd()), Function(s) s.Contains(">Series Details<") AndAlso s.Contains(">Skew, Jun. 27<"))
                End Using
            Finally
                IO.File.Delete(lsFile)
            End Try
        Finally
            Globalization.CultureInfo.DefaultThreadCurrentCulture = loDefaultCulture
            FrontEndSession.OnUi(Sub() Threading.Thread.CurrentThread.CurrentCulture = loCulture)
            loES.SetTradeSeries(loES.AutoSeries)
            If loSeries IsNot Nothing Then loES.SeriesList.RemoveSeries(loSeries.SeriesID)
            CloseAll("frmModelBuilder2")
            CloseAll("frmOptionSheet")
        End Try
    End Sub

    ''' <summary>The options sheet builds the expiry's sheet: the strike line holds each strike of the chain, in order, with the calls' quotes.</summary>
    <Fact>
    Public Sub OptionsSheet_BuildsTheExpirysSheetWithEveryStrike()
        Dim loCore As Core = FrontEndSession.Core
        Dim loES As Contract = Contract(loCore, "CME_EqOp", "ES")
        Dim loForm As Form = Nothing
        FrontEndSession.OnUi(Sub() loCore.NewOptionSheetWindow(Nothing, loES.Expiries.ToList()))
        Try
            Dim loGrid = OpenedGrid("frmOptionSheet", "OptionsGrid", loForm)
            Assert.True(FrontEndSession.WaitFor(Function() Shown(loGrid).Any(Function(r) r("0") = "strike")), "no strike line")
            Dim loStrikes = Shown(loGrid).Single(Function(r) r("0") = "strike")
            Assert.Equal({"5000", "5250", "5600"}, loStrikes.Where(Function(c) c.Key <> "0" AndAlso c.Value <> "" AndAlso IsNumeric(c.Value) AndAlso CInt(c.Value) >= 1000).Select(Function(c) c.Value).ToArray())
            Assert.True(FrontEndSession.OnUi(Function() loGrid.Visible), "the sheet's grid is hidden")
            Assert.True(FrontEndSession.WaitFor(Function() SheetLine(loGrid, "bidprice_c").Where(Function(v) IsPrice(v)).Count() = 3 AndAlso SheetLine(loGrid, "offerprice_c").Where(Function(v) IsPrice(v)).Count() = 3), "no call quotes on the sheet")
            Assert.Contains("E-mini S&P 500 Options", FrontEndSession.OnUi(Function() loForm.Text))
            ' The series' default hedge method (the model's delta): a call's delta falls from 1 to 0 as the strike
            ' rises, the put's is the call's less 1.
            Dim lfDeltas = Function(psLine As String) SheetLine(loGrid, psLine).Where(Function(v) v <> "").Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToList()
            Assert.True(FrontEndSession.WaitFor(Function() lfDeltas("delta_c").Count = 3 AndAlso lfDeltas("delta_p").Count = 3), "no deltas on the sheet")
            Dim loCalls = lfDeltas("delta_c")
            Dim loPuts = lfDeltas("delta_p")
            Assert.True(loCalls(0) > loCalls(1) AndAlso loCalls(1) > loCalls(2) AndAlso loCalls(2) > 0 AndAlso loCalls(0) < 1, String.Join(" ", loCalls))
            For i As Integer = 0 To 2
                Assert.InRange(loPuts(i), loCalls(i) - 1 - 0.02, loCalls(i) - 1 + 0.02)
            Next
        Finally
            CloseAll("frmOptionSheet")
        End Try
    End Sub

    ''' <summary>The program's shared settings host (Friend to the program), for the settings a test changes.</summary>
    Private Shared Function SettingsHost() As Object
        Return GetType(Core).Assembly.GetType("DALLEDEX.T4Screen2.Settings.SharedSettingsHost").GetField("Instance").GetValue(Nothing)
    End Function

    ''' <summary>The options sheet of ES opened, with its grid showing the calls' offers.</summary>
    Private Shared Function OpenESSheet(ByVal poCore As Core) As DALLEDEX.T4Grid.T4Grid
        Dim loES As Contract = Contract(poCore, "CME_EqOp", "ES")
        FrontEndSession.OnUi(Sub() poCore.NewOptionSheetWindow(Nothing, loES.Expiries.ToList()))
        Dim loForm As Form = Nothing
        Dim loGrid = OpenedGrid("frmOptionSheet", "OptionsGrid", loForm)
        Assert.True(FrontEndSession.WaitFor(Function() Shown(loGrid).Any(Function(r) r("0") = "offerprice_c") AndAlso SheetLine(loGrid, "offerprice_c").Where(Function(v) IsPrice(v)).Count() = 3), "no call quotes on the sheet")
        Return loGrid
    End Function

    ''' <summary>The sheet's row of a line and its column of a strike.</summary>
    Private Shared Function SheetCell(ByVal poGrid As DALLEDEX.T4Grid.T4Grid, ByVal psLine As String, ByVal psStrike As String) As Tuple(Of DALLEDEX.T4Grid.GridRow, DALLEDEX.T4Grid.GridColumn)
        Return FrontEndSession.OnUi(Function()
                                        Dim loRows = poGrid.Rows.VisibleRows.Cast(Of DALLEDEX.T4Grid.GridRow).ToList()
                                        Dim loStrikes = loRows.Single(Function(r) r.GetCellDisplayValue(poGrid.Columns(0)) = "strike")
                                        Dim loColumn = poGrid.Columns.Cast(Of DALLEDEX.T4Grid.GridColumn).First(Function(c) loStrikes.GetCellDisplayValue(c) = psStrike)
                                        Return Tuple.Create(loRows.Single(Function(r) r.GetCellDisplayValue(poGrid.Columns(0)) = psLine), loColumn)
                                    End Function)
    End Function

    ''' <summary>A left click (press and release) in the middle of a cell of the sheet.</summary>
    Private Shared Sub ClickCell(ByVal poGrid As DALLEDEX.T4Grid.T4Grid, ByVal poCell As Tuple(Of DALLEDEX.T4Grid.GridRow, DALLEDEX.T4Grid.GridColumn))
        Dim loRect As Drawing.Rectangle = FrontEndSession.OnUi(Function() poGrid.GetCellRect(poCell.Item1, poCell.Item2))
        Dim loArgs As New MouseEventArgs(MouseButtons.Left, 1, loRect.X + loRect.Width \ 2, loRect.Y + loRect.Height \ 2, 0)
        FrontEndSession.Raise(poGrid, "OnMouseDown", loArgs)
        FrontEndSession.Raise(poGrid, "OnMouseUp", loArgs)
    End Sub

    ''' <summary>
    ''' The options sheet's futures strip: the sheet price asks for a price, which the sheet then calculates from (the
    ''' underlying's static price); the market mode label tells the future's mode in words.
    ''' </summary>
    <Fact>
    Public Sub OptionsSheet_SheetPriceTakesATypedPriceAndModeLabelTellsTheMode()
        Dim loCore As Core = FrontEndSession.Core
        Dim loGrid = OpenESSheet(loCore)
        Dim loSheet As Control = FrontEndSession.OnUi(Function() loGrid.Parent)
        Dim loFuture As Market = CType(Member(loSheet, "ContractExpiry"), ContractExpiry).UnderlyingMarket
        Try
            FrontEndSession.Raise(Member(loSheet, "btnSheetPrice"), "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0))
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms("frmInput").Any(Function(f) f.Visible)), "no price asked for")
            Dim loInput As Form = FrontEndSession.OpenForms("frmInput").Single(Function(f) f.Visible)
            FrontEndSession.OnUi(Sub()
                                     CType(Member(loInput, "txtInput"), Control).Text = "5300"
                                     CType(Member(loInput, "bbOK_Click"), Reflection.MethodInfo).Invoke(loInput, {Nothing, EventArgs.Empty})
                                 End Sub)
            Assert.Equal(CType(Price.FromDisplay(loFuture, "5300"), Price?), loFuture.UserStaticPrice)

            FrontEndSession.Raise(Member(loSheet, "lblFutMode"), "OnClick", EventArgs.Empty)
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms("frmTip").Any()), "no mode told")
            Dim lsMode As String = FrontEndSession.OnUi(Function() CType(Member(loSheet, "lblFutMode"), ToolStripItem).Text)
            Assert.Equal(loFuture.GetDepth().Mode.ToString(), lsMode)
            Assert.Contains(FrontEndSession.OpenForms("frmTip"), Function(f) CStr(Member(f, "mstrText")) = loFuture.ToString() & ": " & lsMode)
        Finally
            FrontEndSession.OnUi(Sub() loFuture.UserStaticPrice = Nothing)
            CloseAll("frmOptionSheet")
        End Try
    End Sub

    ''' <summary>
    ''' A click on a cell of the options sheet: on an offer it trades that option (a left click joins the offer: a sell
    ''' there, of the global option quantity, sent at once when trades are not confirmed); on a delta it adds the option
    ''' to the strategy solver as a bought leg.
    ''' </summary>
    <Fact>
    Public Sub OptionsSheet_ClickOnAnOfferTradesItAndOnADeltaAddsItToTheSolver()
        Dim loCore As Core = FrontEndSession.Core
        Dim loClickTrading As Object = SettingsHost().OptionsGlobalClickTradingConfig
        Dim liQuantity As Integer = loClickTrading.OptionQuantity
        Dim loOrderEntry As Object = loCore.Settings.OrderEntrySettings
        Dim leConfirm As TradeConfirm = loOrderEntry.TradeConfirmations
        Dim loAccount As Account = loCore.Account
        Dim loCall As Market = Contract(loCore, "CME_EqOp", "ES").Markets.Item("XCME_EqOp ES (M27) C 5250")
        Dim loOrders As New List(Of Order)
        Dim loAdded As Account.OrderAddedEventHandler = Sub(a, p, u)
                                                            For i As Integer = 0 To u.Count - 1
                                                                If u(i).Market Is loCall Then loOrders.Add(u(i))
                                                            Next
                                                        End Sub
        AddHandler loAccount.OrderAdded, loAdded
        Try
            FrontEndSession.OnUi(Sub()
                                     loClickTrading.OptionQuantity = 1
                                     loOrderEntry.TradeConfirmations = TradeConfirm.None
                                 End Sub)
            Dim loGrid = OpenESSheet(loCore)
            ClickCell(loGrid, SheetCell(loGrid, "offerprice_c", "5250"))
            Assert.True(FrontEndSession.WaitFor(Function() loOrders.Count = 1), "no order on the 5250 call")
            Assert.Equal(BuySell.Sell, loOrders(0).BuySell)
            ' The order is added as it is sent; its volume comes with the server's answer.
            Assert.True(FrontEndSession.WaitFor(Function() loOrders(0).CurrentVolume = 1), "volume " & loOrders(0).CurrentVolume)
            Assert.Equal(PriceType.Limit, loOrders(0).PriceType)

            CloseAll("frmOptionStrategySolver")
            ClickCell(loGrid, SheetCell(loGrid, "delta_c", "5250"))
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms("frmOptionStrategySolver").Count = 1), "no solver")
            Dim loLegs = CType(Member(FrontEndSession.OpenForms("frmOptionStrategySolver").Single(), "moLegEditors"), IList)
            Assert.Equal(1, FrontEndSession.OnUi(Function() loLegs.Count))
            Dim loLeg As Object = FrontEndSession.OnUi(Function() Member(loLegs(0), "Leg"))
            Assert.Same(loCall, Member(loLeg, "Market"))
            Assert.Equal(BuySell.Buy, CType(Member(loLeg, "BuySell"), BuySell))
        Finally
            RemoveHandler loAccount.OrderAdded, loAdded
            FrontEndSession.OnUi(Sub()
                                     loClickTrading.OptionQuantity = liQuantity
                                     loOrderEntry.TradeConfirmations = leConfirm
                                     Dim loRevise As OrderRevise = loCore.Host.AccountData.OrderRevise()
                                     For Each loOrder As Order In loOrders.Where(Function(o) o.IsWorking)
                                         loRevise.Add(loOrder)
                                     Next
                                     If loRevise.Count > 0 Then loRevise.Pull()
                                 End Sub)
            CloseAll("frmOptionStrategySolver")
            CloseAll("frmOptionSheet")
        End Try
    End Sub

    ''' <summary>
    ''' The sheet's cells calculate only while shown: a cell that comes into view as the sheet scrolls, or stays in
    ''' view as it is resized, is started again (it takes the data handler's ticks).
    ''' </summary>
    <Fact>
    Public Sub OptionsSheet_CellsShownByAScrollOrAResizeStartCalculating()
        Dim loCore As Core = FrontEndSession.Core
        Dim loGrid = OpenESSheet(loCore)
        Try
            Dim loController As Object = Member(FrontEndSession.OnUi(Function() loGrid.Parent), "moGridController")
            Dim loHandler As Object = Member(loController, "DynamicDataHandler")
            Dim loBid = SheetCell(loGrid, "bidprice_c", "5250")
            Dim loItem As Object = FrontEndSession.OnUi(Function() loBid.Item1(loBid.Item2.DataIndex))
            Dim lfStarted = Function() FrontEndSession.OnUi(Function()
                                                                 Dim loTick = CType(Member(loHandler, "TickEvent"), [Delegate])
                                                                 Return loTick IsNot Nothing AndAlso loTick.GetInvocationList().Any(Function(d) d.Target Is loItem)
                                                             End Function)
            ' The check timer starts the shown cells once after each change (then stands at Date.MaxValue).
            Dim lfChecked = Function() CDate(Member(loController, "mdtLastSubscriptionCheckTime")) = Date.MaxValue
            Assert.True(FrontEndSession.WaitFor(Function() lfStarted() AndAlso lfChecked()), "the shown cell does not calculate")
            ' A short sheet (its grid fills it): the bid line is stopped and scrolled into view.
            FrontEndSession.OnUi(Sub() loGrid.Parent.Height -= loGrid.Height - loGrid.Rows(0).Height * 3)
            Assert.True(FrontEndSession.WaitFor(lfChecked))
            FrontEndSession.OnUi(Sub() loItem.Stop())
            Assert.False(lfStarted())
            FrontEndSession.OnUi(Sub() loGrid.ScrollToRow(loBid.Item1, DALLEDEX.T4Grid.ScrollToRowMethod.Middle))
            Assert.True(FrontEndSession.WaitFor(lfStarted, 5000), "a cell scrolled into view does not calculate")
            Assert.True(FrontEndSession.WaitFor(lfChecked))
            FrontEndSession.OnUi(Sub() loItem.Stop())
            FrontEndSession.OnUi(Sub() loGrid.Parent.Height += 1)
            Assert.True(FrontEndSession.WaitFor(lfStarted, 5000), "a cell in view after a resize does not calculate")
        Finally
            CloseAll("frmOptionSheet")
        End Try
    End Sub

    ''' <summary>
    ''' The options sheet repaints a cell when it changes (its cell raises Updated on the sheet's calculation
    ''' ticks): a call's bid, offer or theo drawn once is drawn again with the book's next value.
    ''' </summary>
    <Fact>
    Public Sub OptionsSheet_RepaintsACellWhenItChanges()
        Dim loCore As Core = FrontEndSession.Core
        Dim loForm As Form = Nothing
        Dim loGrid = OpenedSheet(loCore, loForm)
        ' The price last drawn in each cell of those lines (by line and strike column).
        Dim loDrawn As New Dictionary(Of String, String)
        Dim loPaint As DALLEDEX.T4Grid.T4Grid.CustomDrawGridCellEventHandler =
            Sub(sender, e)
                If {"bidprice_c", "offerprice_c", "theo_c"}.Contains(TryCast(e.Row(0), String)) AndAlso IsPrice(e.FormattedCellValue) Then loDrawn(CStr(e.Row(0)) & e.Column.Name) = e.FormattedCellValue
            End Sub
        FrontEndSession.OnUi(Sub() AddHandler loGrid.CustomDrawGridCell, loPaint)
        Try
            Dim loFirst As Dictionary(Of String, String) = Nothing
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    loFirst = New Dictionary(Of String, String)(loDrawn)
                                                    Return loFirst.Count > 0
                                                End Function), "no price drawn")
            Assert.True(FrontEndSession.WaitFor(Function() loFirst.Any(Function(c) loDrawn(c.Key) <> c.Value), 60000), "no cell drawn again with a new price")
        Finally
            FrontEndSession.OnUi(Sub() RemoveHandler loGrid.CustomDrawGridCell, loPaint)
            CloseAll("frmOptionSheet")
        End Try
    End Sub

    ''' <summary>
    ''' Every profile carries the option windows' settings of it: the sheet's futures steps move the underlying's
    ''' sheet price from the live one by the profile's futures increment, its volatility steps move the curve
    ''' by the volatility increment, and model management's right panel edits the profile's skew and increments.
    ''' </summary>
    <Fact>
    Public Sub OptionsSheet_FuturesAndVolatilityStepsActOnTheProfilesSettings()
        Dim loCore As Core = FrontEndSession.Core
        Dim loES As Contract = Contract(loCore, "CME_EqOp", "ES")
        Dim loForm As Form = Nothing
        Dim loGrid = OpenedSheet(loCore, loForm)
        Dim loSheet As Control = FrontEndSession.OnUi(Function() loGrid.Parent)
        Dim loController As Object = FrontEndSession.Member(loSheet, "moGridController")
        Dim loUnderlying As Market = loES.Expiries.First().UnderlyingMarket
        Try
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.Member(loController, "Profile") IsNot Nothing AndAlso CType(FrontEndSession.Member(FrontEndSession.Member(loController, "DynamicDataHandler"), "AtTheMoneyCash"), Double?).HasValue), "no live price on the sheet")
            Dim loProfile = CType(FrontEndSession.Member(loController, "Profile"), VolatilityProfileBase)
            Dim lfStep = Sub(psButton As String) FrontEndSession.OnUi(Sub() CType(FrontEndSession.Member(loSheet, psButton), Reflection.MethodInfo).Invoke(loSheet, {Nothing, EventArgs.Empty}))
            Dim lfFutures = Sub(pbUp As Boolean) FrontEndSession.OnUi(Sub() CType(FrontEndSession.Member(loSheet, "IncrementFuturesPrice"), Reflection.MethodInfo).Invoke(loSheet, {pbUp}))
            lfFutures(True)
            Dim loUp As DALLEDEX.Price? = loUnderlying.UserStaticPrice
            Assert.True(loUp.HasValue, "no sheet price after the futures step up")
            lfFutures(False)
            Assert.True(loUnderlying.UserStaticPrice.Value < loUp.Value, "the futures step down did not lower the sheet price")

            Dim ldVol As Double = loProfile.Config.Knots.Values(0).Volatility
            lfStep("btnVolByIncrTickUp_Click")
            ' One increment (0.001) up, then down, the curve kept to 4 places.
            Assert.InRange(loProfile.Config.Knots.Values(0).Volatility, ldVol + 0.0005, ldVol + 0.0015)
            lfStep("btnVolByIncrTickDown_Click")
            Assert.InRange(loProfile.Config.Knots.Values(0).Volatility, ldVol - 0.0005, ldVol + 0.0005)

            FrontEndSession.OnUi(Sub() loCore.NewModelBuilder(loES, Nothing, ProfileUseType.ModelBuilder))
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms("frmModelBuilder2").Count = 1), "no model management window")
            Dim loBuilder As Form = FrontEndSession.OpenForms("frmModelBuilder2").Single()
            ' The builder itself, the skew, its increments and the advanced settings.
            Assert.Equal(4, FrontEndSession.OnUi(Function() CType(CType(FrontEndSession.Member(loBuilder, "GetRightComponents"), Reflection.MethodInfo).Invoke(loBuilder, Nothing), IEnumerable(Of Object)).Count()))
        Finally
            loUnderlying.UserStaticPrice = Nothing
            CloseAll("frmModelBuilder2")
            CloseAll("frmOptionSheet")
        End Try
    End Sub

    ''' <summary>
    ''' The series' default day count (DaysToExpiryCalculationType.Default) means one thing: calendar days over
    ''' a 365-day year, as the models take them (the ES expiry's time is its days to expiry / 365, not / 261).
    ''' </summary>
    <Fact>
    Public Sub SeriesDefaultTimeToExpiry_IsCalendarDaysOverA365DayYear()
        Dim loES As Contract = Contract(FrontEndSession.Core, "CME_EqOp", "ES")
        Dim loExpiry As ContractExpiry = Nothing
        Dim loProfile As VolatilityProfileBase = Nothing
        Assert.True(loES.Expiries.TryGetFirstExpiry(loExpiry) AndAlso loES.AutoSeries.TryGetProfile(loExpiry.ExpiryDate, loProfile))
        Assert.Equal(DaysToExpiryCalculationType.Default, loProfile.Series.Config.DTECalcType)
        Dim ldDays As Double = loProfile.Model.GetTimeInDays().Value
        Assert.InRange(ldDays, 1, 1000)
        Assert.Equal(ldDays / 365, loProfile.Model.GetTimeInYears().Value, 9)
    End Sub

    ''' <summary>
    ''' A series set to the business-day 252 count (DaysToExpiryCalculationType.Bus252) prices over a 252-day year:
    ''' its model's year and its profiles' time in years (a 261-day year gave other theos).
    ''' </summary>
    <Fact>
    Public Sub SeriesBus252_PricesOverA252DayYear()
        Dim loES As Contract = Contract(FrontEndSession.Core, "CME_EqOp", "ES")
        Dim loExpiry As ContractExpiry = Nothing
        Dim loProfile As VolatilityProfileBase = Nothing
        Assert.True(loES.Expiries.TryGetFirstExpiry(loExpiry) AndAlso loES.AutoSeries.TryGetProfile(loExpiry.ExpiryDate, loProfile))
        Dim loConfig As SeriesConfig = loProfile.Series.Config
        Try
            FrontEndSession.OnUi(Sub()
                                     loConfig.DTECalcType = DaysToExpiryCalculationType.Bus252
                                     loConfig.RiskFreeRate = loConfig.RiskFreeRate
                                 End Sub)
            Assert.Equal(252, loProfile.Series.Model.DaysInYear)
            Assert.Equal(loProfile.Model.GetTimeInDays().Value / 252, loProfile.Model.GetTimeInYears().Value, 9)
        Finally
            FrontEndSession.OnUi(Sub()
                                     loConfig.DTECalcType = DaysToExpiryCalculationType.Default
                                     loConfig.RiskFreeRate = loConfig.RiskFreeRate
                                 End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' Windows > Options Sheet: OK in the expiry picker with no expiry chosen opens no sheet (the next sheet,
    ''' on the ES expiries, is the only one).
    ''' </summary>
    <Fact>
    Public Sub OptionsSheet_ExpiryPickerLeftEmptyOpensNoSheet()
        Dim loCore As Core = FrontEndSession.Core
        Dim loES As Contract = Contract(loCore, "CME_EqOp", "ES")
        CloseAll("frmOptionSheet")
        Try
            FrontEndSession.OnUi(Sub()
                                     FrontEndSession.ClickOKWhenShown("frmContractExpiryPicker2")
                                     loCore.Forms.MainForm.OpenWindow(T4ClientWindow.OptionsSheet)
                                     loCore.NewOptionSheetWindow(Nothing, loES.Expiries.ToList())
                                 End Sub)
            Dim loForm As Form = Nothing
            OpenedGrid("frmOptionSheet", "OptionsGrid", loForm)
            Assert.Contains("E-mini S&P 500 Options", FrontEndSession.OnUi(Function() loForm.Text))
        Finally
            CloseAll("frmOptionSheet")
        End Try
    End Sub

    ''' <summary>A strike with a put but no call: the call/put board row carries the put's cells under the put columns.</summary>
    <Fact>
    Public Sub CallPutBoard_PutOnlyStrikeKeepsThePutUnderItsColumns()
        Dim loES As Contract = Contract(FrontEndSession.Core, "CME_EqOp", "ES")
        Dim loPut As Market = loES.Markets.Item("XCME_EqOp ES (M27) P 5000")
        Dim loRow As New OptionBoard2.OptionGridRow2(loES, "M27", "5000", 5000, loPut.LastTradingDate, Nothing, loPut)
        Dim laCells As Object() = FrontEndSession.OnUi(Function() loRow.ToArray())
        Assert.Equal(OptionBoard2.OptionGridRow2.ColumnDataIndex.PutMarketID + 1, laCells.Length)
        Assert.Equal(loPut.MarketID, CStr(laCells(OptionBoard2.OptionGridRow2.ColumnDataIndex.PutMarketID)))
        Assert.Null(laCells(OptionBoard2.OptionGridRow2.ColumnDataIndex.CallMarketID))
    End Sub

    ''' <summary>
    ''' The sheets' calculation timer stopped from its Tick handler stays stopped: that tick is the last
    ''' (the restart after a tick does not undo a Stop).
    ''' </summary>
    <Fact>
    Public Sub CalculationTimer_StoppedDuringATickTicksNoMore()
        Dim liTicks As Integer = 0
        Using loTimer As New OptionSheet.CalculationTimer(60)
            AddHandler loTimer.Tick, Sub()
                                         Threading.Interlocked.Increment(liTicks)
                                         loTimer.Stop()
                                     End Sub
            loTimer.Start()
            Assert.True(FrontEndSession.WaitFor(Function() liTicks > 0), "no tick")
            Threading.Thread.Sleep(500)
            Assert.Equal(1, liTicks)
            Assert.False(loTimer.IsActive)
        End Using
    End Sub

End Class
