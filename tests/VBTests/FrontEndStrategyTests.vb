Imports System.Windows.Forms
Imports DALLEDEX
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2
Imports Xunit
Imports VBTests.FrontEndSession

''' <summary>
''' 019 (the front-end), strategy and risk windows: the option strategy solvers, the saved strategies,
''' the portfolio analyzer, the spread matrix, the forward curves and the spreader manager, opened as the
''' main window's Windows menu opens them, against the stand-in (ES futures and options, CL calendar spreads).
''' </summary>
Public Class FrontEndStrategyTests


    Private Shared Function GetMarket(ByVal poCore As Core, ByVal psExchange As String, ByVal psContract As String, ByVal psMarket As String) As Market
        Dim loLoader As MarketLoader = poCore.Host.MarketData.GetMarket(psExchange, psContract, psMarket, False)
        Assert.True(FrontEndSession.WaitFor(Function() loLoader.Complete AndAlso loLoader.Market IsNot Nothing), "market " & psMarket)
        Return loLoader.Market
    End Function

    ''' <summary>The one open window of the class (waits for it).</summary>
    Private Shared Function WaitForForm(ByVal psClassName As String) As Form
        Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms(psClassName).Count > 0), psClassName & " not open")
        Return FrontEndSession.OpenForms(psClassName).Last()
    End Function

    ''' <summary>A new Solver 2 window, with the ES future and its 5250 call (poCall) loaded.</summary>
    Private Shared Function OpenSolver2(ByRef poCall As Market) As Form
        Dim loCore As Core = FrontEndSession.Core
        GetMarket(loCore, "CME_Eq", "ES", "XCME_Eq ES (M27)")
        poCall = GetMarket(loCore, "CME_EqOp", "ES", "XCME_EqOp ES (M27) C 5250")
        FrontEndSession.OnUi(Sub() loCore.NewOptionStrategySolver2(Nothing))
        Return WaitForForm("frmOptionStrategySolver2")
    End Function

    ''' <summary>Every cell text of the grid, row by row.</summary>
    Private Shared Function GridTexts(ByVal poGrid As DALLEDEX.T4Grid.T4Grid) As List(Of String())
        Dim loRows As New List(Of String())
        For r As Integer = 0 To poGrid.RowCount - 1
            Dim liRow As Integer = r
            loRows.Add(poGrid.Columns.Cast(Of DALLEDEX.T4Grid.GridColumn).Select(Function(c) poGrid.Rows(liRow).GetCellDisplayValue(c.Name)).ToArray())
        Next
        Return loRows
    End Function

    ''' <summary>
    ''' Picks the item of the text in the drop-down list of a row's cell, as a user does: a click on the cell opens its
    ''' editor with the list dropped down, the item is chosen and the list closes.
    ''' </summary>
    Private Shared Sub ChooseInCell(ByVal poGrid As DALLEDEX.T4Grid.T4Grid, ByVal poRowID As Object, ByVal psColumn As String, ByVal psItem As String)
        Dim loEditor As ComboBox = FrontEndSession.OnUi(Function()
                                                            poGrid.FocusCell(poGrid.FindRow(poRowID), poGrid.Columns(psColumn))
                                                            Dim loCombo = CType(poGrid.Columns(psColumn).ColumnEditor, ComboBox)
                                                            loCombo.SelectedIndex = loCombo.Items.Cast(Of Object).ToList().FindIndex(Function(i) loCombo.GetItemText(i) = psItem)
                                                            Assert.NotEqual(-1, loCombo.SelectedIndex)
                                                            Return loCombo
                                                        End Function)
        FrontEndSession.OnUi(Sub() loEditor.DroppedDown = False)
    End Sub

    ''' <summary>Whether the button draws its text: a pixel inside its border that is not its background.</summary>
    Private Shared Function ShowsText(ByVal poButton As Control) As Boolean
        Using loBitmap As New Drawing.Bitmap(poButton.Width, poButton.Height)
            poButton.DrawToBitmap(loBitmap, New Drawing.Rectangle(Drawing.Point.Empty, poButton.Size))
            Dim loBack As Drawing.Color = loBitmap.GetPixel(3, 3)
            For x As Integer = 3 To poButton.Width - 4
                For y As Integer = 3 To poButton.Height - 4
                    If loBitmap.GetPixel(x, y) <> loBack Then Return True
                Next
            Next
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Picks the contract in the contract picker once it shows and lists it (its row selected, then OK), as a user
    ''' does: call on the UI thread before the call that opens the picker.
    ''' </summary>
    Private Shared Sub PickContractWhenShown(ByVal poContract As Contract)
        Dim loTimer As New Timer With {.Interval = 200}
        AddHandler loTimer.Tick, Sub()
                                     Dim loPicker As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "frmContractMultiPicker2" AndAlso f.Visible)
                                     If loPicker Is Nothing Then Exit Sub
                                     Dim loContracts = CType(Member(loPicker, "gContracts"), DALLEDEX.T4Grid.T4Grid)
                                     Dim loRow = loContracts.Rows.Cast(Of DALLEDEX.T4Grid.GridRow).FirstOrDefault(Function(r) r.RowData IsNot Nothing AndAlso Member(r.RowData, "Contract") Is poContract)
                                     If loRow Is Nothing Then Exit Sub
                                     loTimer.Stop()
                                     loContracts.SelectRows(loRow)
                                     CType(loPicker.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                 End Sub
        loTimer.Start()
    End Sub

    ''' <summary>
    ''' Send to Solver on an ES option: the solver window shows the option as the strategy's one leg, bought
    ''' once, and prices the strategy from its market (the option's best bid and offer).
    ''' </summary>
    <Fact>
    Public Sub Solver_SendToSolverBuildsTheStrategyFromTheESOptionAndShowsItsMarket()
        Dim loCore As Core = FrontEndSession.Core
        GetMarket(loCore, "CME_Eq", "ES", "XCME_Eq ES (M27)")
        Dim loCall As Market = GetMarket(loCore, "CME_EqOp", "ES", "XCME_EqOp ES (M27) C 5250")
        Dim loDepth As MarketDepth = Nothing
        AddHandler loCall.MarketDepthUpdate, Sub(m, d) loDepth = d
        loCall.DepthSubscribe(DepthBuffer.Book_Trades, DepthLevels.All)
        Assert.True(FrontEndSession.WaitFor(Function() loDepth IsNot Nothing AndAlso loDepth.Bids.Count > 0 AndAlso loDepth.Offers.Count > 0), "no book")

        FrontEndSession.OnUi(Sub() loCore.OptionStrategySolverDialog(loCall))
        Dim loSolver As Form = WaitForForm("frmOptionStrategySolver")

        Dim loEditors As IList = CType(Member(loSolver, "moLegEditors"), IList)
        Assert.Equal(1, FrontEndSession.OnUi(Function() loEditors.Count))
        Dim loLeg As Object = FrontEndSession.OnUi(Function() Member(loEditors(0), "Leg"))
        Assert.Same(loCall, Member(loLeg, "Market"))
        Assert.Equal(BuySell.Buy, CType(Member(loLeg, "BuySell"), BuySell))
        Assert.Equal(1, CInt(Member(loLeg, "Ratio")))

        Dim lsBid As String = ""
        Dim lsOffer As String = ""
        Assert.True(FrontEndSession.WaitFor(Function()
                                                lsBid = loCall.GetDepth().DisplayBestBidString
                                                lsOffer = loCall.GetDepth().DisplayBestOfferString
                                                Return CType(Member(loSolver, "btnBidPrice"), ToolStripItem).Text = lsBid AndAlso
                                                       CType(Member(loSolver, "btnOfferPrice"), ToolStripItem).Text = lsOffer
                                            End Function),
                    "bid/offer " & FrontEndSession.OnUi(Function() CType(Member(loSolver, "btnBidPrice"), ToolStripItem).Text & " / " & CType(Member(loSolver, "btnOfferPrice"), ToolStripItem).Text) & ", expected " & lsBid & " / " & lsOffer)

        ' The strategy's theoretical value, from the ES future's price by the contract's default method
        ' and the leg's volatility: shown, with no message asking for a futures price or a series.
        Dim loTheo = CType(Member(loSolver, "btnTheoPrice"), ToolStripItem)
        Dim loMessage = CType(Member(loSolver, "lblMessages"), ToolStripItem)
        Assert.True(FrontEndSession.WaitFor(Function() loTheo.Text.Trim() <> "" AndAlso Not loMessage.Available),
                    "theo '" & FrontEndSession.OnUi(Function() loTheo.Text) & "', message '" & FrontEndSession.OnUi(Function() If(loMessage.Available, loMessage.Text, "")) & "'")
        FrontEndSession.OnUi(Sub() loSolver.Close())
    End Sub

    ''' <summary>
    ''' Send To Solver on a FaST board row (its right-click menu) shows the solver window on the screen with the
    ''' row's option as the strategy (the window was owned again when shown a second time, which Mono answers by
    ''' moving it off the screen), all its strips in view (the bid and offer strip was cut off, and off the window: it
    ''' was hidden before the window existed) with their buttons' whole text (the last digit of a price was cut off); a second
    ''' leg keeps the legs' Buy/Sell buttons showing their side (blank in the display font).
    ''' </summary>
    <Fact>
    Public Sub Solver_SendToSolverFromTheFastBoardShowsTheSolver()
        Dim loCore As Core = FrontEndSession.Core
        Dim loES As Contract = GetMarket(loCore, "CME_EqOp", "ES", "XCME_EqOp ES (M27) C 5250").Contract
        Dim loBoard As Form = FrontEndSession.OpenWindow("frmFastBoard", Sub() loCore.NewFastBoardWindow(Nothing, loES))
        Dim loFast As Object = Member(loBoard, "FG")
        Dim loGrid = CType(Member(loFast, "pgRanking"), DALLEDEX.T4Grid.T4Grid)
        Try
            Assert.True(FrontEndSession.WaitFor(Function() loGrid.RowCount = 5), "no snapshot rows")
            Dim loMarket As Market = FrontEndSession.OnUi(Function()
                                                              loGrid.SelectRows(loGrid.Rows(0))
                                                              CType(Member(loFast, "mnuSendToSolver"), ToolStripItem).PerformClick()
                                                              Return CType(Member(loGrid.Rows(0).RowData(1), "Market"), Market)
                                                          End Function)
            Dim loSolver As Form = WaitForForm("frmOptionStrategySolver")
            Assert.True(FrontEndSession.WaitFor(Function() IsViewable(loSolver)), "the solver is not on the screen")
            Dim loEditors As IList = CType(Member(loSolver, "moLegEditors"), IList)
            Assert.Same(loMarket, FrontEndSession.OnUi(Function() Member(Member(loEditors(0), "Leg"), "Market")))

            ' The window and its top panel show every strip, the strategy's bid and offer (the last) too.
            Dim loSplitter = CType(Member(loSolver, "scSplitter"), SplitContainer)
            Dim loQuotes = CType(Member(loSolver, "tsMarket"), ToolStrip)
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OnUi(Function() loQuotes.Visible AndAlso IsViewable(loQuotes) AndAlso loSplitter.Panel1.ClientSize.Height >= loQuotes.Bottom)),
                        FrontEndSession.OnUi(Function() "bid and offer strip on the screen: " & IsViewable(loQuotes) & ", top panel " & loSplitter.Panel1.ClientSize.Height & " high, the strip's bottom at " & loQuotes.Bottom))
            ' Each themed text button of its strips holds its whole text ("Spread", not "Spre"; a price's last digit):
            ' the button paints its text inside its ContentRectangle.
            FrontEndSession.OnUi(Sub()
                                     For Each lsStrip As String In {"tsTools", "tsSolvedName", "tsResults", "tsMarket"}
                                         Dim loStrip = CType(Member(loSolver, lsStrip), ToolStrip)
                                         Using loGraphics As Drawing.Graphics = loStrip.CreateGraphics()
                                             For Each loItem In loStrip.Items.OfType(Of ToolStripBetterButton)().Where(Function(i) i.Visible AndAlso i.DisplayStyle = ToolStripItemDisplayStyle.Text)
                                                 Dim lnText As Single = loGraphics.MeasureString(loItem.Text, loItem.Font).Width
                                                 Assert.True(loItem.ContentRectangle.Width + 1 > lnText, loItem.Name & " '" & loItem.Text & "' is " & loItem.ContentRectangle.Width & " wide inside for its text " & lnText & " wide")
                                             Next
                                         End Using
                                     Next
                                 End Sub)
            ' A second leg (an option pressed on a sheet) gives the legs the display font: their Buy/Sell buttons
            ' still show their side.
            Dim loOther As Market = {"C 5000", "C 5600"}.Select(Function(s) GetMarket(loCore, "CME_EqOp", "ES", "XCME_EqOp ES (M27) " & s)).First(Function(m) m IsNot loMarket)
            FrontEndSession.OnUi(Sub() CType(Member(loCore, "OptionStrategySolverAddLeg"), Reflection.MethodInfo).Invoke(loCore, New Object() {loOther, BuySell.Buy}))
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OnUi(Function() loEditors.Count) = 2), "no second leg")
            For Each loEditor As Control In FrontEndSession.OnUi(Function() loEditors.Cast(Of Control).ToList())
                Dim loSide = CType(Member(loEditor, "btnBuySell"), Button)
                Assert.True(FrontEndSession.OnUi(Function() ShowsText(loSide)), "blank " & loSide.Text & " button")
            Next
            FrontEndSession.OnUi(Sub() loSolver.Close())
        Finally
            FrontEndSession.OnUi(Sub() loBoard.Close())
        End Try
    End Sub

    ''' <summary>
    ''' Solver 2: a leg on the ES options contract (as the contract picker of its first Add Leg gives it)
    ''' starts at an option of the first expiry, bought once; the next Add Leg adds the next strike up of
    ''' that expiry, and the grid shows both legs under the summary and the Add Leg row.
    ''' </summary>
    <Fact>
    Public Sub Solver2_AddLegBuildsTheLegsFromTheESOptions()
        Dim loCall As Market = Nothing
        Dim loSolver As Form = OpenSolver2(loCall)
        Dim loGrid = CType(Member(loSolver, "pgStrategies"), DALLEDEX.T4Grid.T4Grid)
        Assert.Equal(3, FrontEndSession.OnUi(Function() loGrid.RowCount))

        Dim loRows As IList = CType(Member(loSolver, "moStrategyLegGridRows"), IList)
        Dim loRowType As Type = loRows.GetType().GetGenericArguments()(0)
        Dim loOnAddLeg = CType(Member(loSolver, "OnAddLeg"), Reflection.MethodInfo)
        FrontEndSession.OnUi(Sub()
                                 loRows.Add(Activator.CreateInstance(loRowType, loCall.Contract, Member(loSolver, "moCalculationTimer")))
                                 loOnAddLeg.Invoke(loSolver, New Object() {Nothing})
                             End Sub)
        Assert.Equal(2, FrontEndSession.OnUi(Function() loRows.Count))
        Dim loFirst As Market = CType(Member(Member(loRows(0), "moStrategyLeg"), "Market"), Market)
        Dim loSecond As Market = CType(Member(Member(loRows(1), "moStrategyLeg"), "Market"), Market)
        Assert.Equal(loCall.ExpiryDate, loFirst.ExpiryDate)
        Assert.Equal(loFirst.ExpiryDate, loSecond.ExpiryDate)
        Assert.True(loSecond.StrikePriceValue > loFirst.StrikePriceValue, loFirst.MarketID & " then " & loSecond.MarketID)
        Assert.Equal(BuySell.Buy, CType(Member(Member(loRows(1), "moStrategyLeg"), "BuySell"), BuySell))
        Assert.True(FrontEndSession.WaitFor(Function() loGrid.RowCount = 5, 5000), "grid rows " & FrontEndSession.OnUi(Function() loGrid.RowCount))
        FrontEndSession.OnUi(Sub() loSolver.Close())
    End Sub

    ''' <summary>
    ''' Solver 2 follows its strategy: Add Leg with nothing picked in its contract picker adds no leg (and throws
    ''' nothing); with two ES options as legs, the summary row and the legs' rows show the strategy's theoretical
    ''' values and days to expiry once it is calculated; the Buy/Sell editor lists each side once (BuySell's
    ''' aliases are one value).
    ''' </summary>
    <Fact>
    Public Sub Solver2_RowsFollowTheStrategy()
        Dim loCall As Market = Nothing
        Dim loSolver As Form = OpenSolver2(loCall)
        Dim loGrid = CType(Member(loSolver, "pgStrategies"), DALLEDEX.T4Grid.T4Grid)
        Dim loRows As IList = CType(Member(loSolver, "moStrategyLegGridRows"), IList)
        Dim loOnAddLeg = CType(Member(loSolver, "OnAddLeg"), Reflection.MethodInfo)
        Dim loTraces As New IO.StringWriter
        Dim loListener As New TextWriterTraceListener(loTraces)
        Trace.Listeners.Add(loListener)
        Try
            FrontEndSession.OnUi(Sub()
                                     FrontEndSession.ClickOKWhenShown("frmContractMultiPicker2")
                                     loOnAddLeg.Invoke(loSolver, New Object() {Nothing})
                                 End Sub)
            Assert.Equal(0, FrontEndSession.OnUi(Function() loRows.Count))
            Assert.DoesNotContain("OnAddLeg", loTraces.ToString())

            FrontEndSession.OnUi(Sub()
                                     loRows.Add(Activator.CreateInstance(loRows.GetType().GetGenericArguments()(0), loCall.Contract, Member(loSolver, "moCalculationTimer")))
                                     loOnAddLeg.Invoke(loSolver, New Object() {Nothing})
                                 End Sub)
            Dim loIDs As List(Of Object) = {Member(Member(loSolver, "moStrategyItemGridRow"), "ID")}.Concat(loRows.Cast(Of Object).Select(Function(r) Member(r, "ID"))).ToList()
            Assert.True(FrontEndSession.WaitFor(Function() loIDs.All(Function(id) loGrid.FindRow(id) IsNot Nothing AndAlso loGrid.FindRow(id).GetCellDisplayValue("Theo") <> "")),
                        "theos: " & String.Join(" | ", FrontEndSession.OnUi(Function() loIDs.Select(Function(id) If(loGrid.FindRow(id)?.GetCellDisplayValue("Theo"), "no row")).ToList())))
            Assert.True(FrontEndSession.OnUi(Function() CDbl(Member(Member(loSolver, "moStrategyItemGridRow"), "DTE"))) > 0)

            ' The summary row shows the strategy as a leg row shows its leg: its side (two calls bought: Buy), its type
            ' (the strategy's exchange name, where a leg shows call or put) and the theos in the theo precision.
            Dim loSettings As Object = GetType(Core).Assembly.GetType("DALLEDEX.T4Screen2.Settings.SharedSettingsHost").GetField("Instance").GetValue(Nothing)
            Dim liPrecision As Integer = CInt(Member(Member(loSettings, "OptionsGlobalSettings"), "PrecisionTheo"))
            Dim Shown = Function() FrontEndSession.OnUi(Function()
                                                            Dim loStrategy As Object = Member(Member(loSolver, "moStrategyItemGridRow"), "StrategyItem")
                                                            Dim loSummary = loGrid.FindRow(loIDs(0))
                                                            Dim loExpected As New List(Of String) From {"Buy", CStr(Member(loStrategy, "CMEName")), Price.ToDisplayRounded(CType(Member(loStrategy, "IMarketConversion"), Price.IMarketConversion), CType(Member(loStrategy, "Theo"), Price?), liPrecision)}
                                                            Dim loCells As New List(Of String) From {loSummary.GetCellDisplayValue("BuySell"), loSummary.GetCellDisplayValue("CallPutFuture"), loSummary.GetCellDisplayValue("Theo")}
                                                            For Each loRow As Object In loRows
                                                                Dim loLeg As Object = Member(loRow, "Leg")
                                                                loExpected.Add(Price.ToDisplayRounded(CType(Member(loLeg, "Market"), Market), CType(Member(loLeg, "TheoPrice"), Price?), liPrecision))
                                                                loCells.Add(loGrid.FindRow(Member(loRow, "ID")).GetCellDisplayValue("Theo"))
                                                            Next
                                                            Return {String.Join(" | ", loExpected), String.Join(" | ", loCells)}
                                                        End Function)
            Assert.True(FrontEndSession.WaitFor(Function() Shown()(0) = Shown()(1)), "summary and theos " & Shown()(1) & ", expected " & Shown()(0))
            Assert.DoesNotContain("noneselected", Shown()(1))

            ' A leg whose month has lost its trade series disqualifies the strategy, though the last leg qualifies.
            Dim loStrategyItem As Object = FrontEndSession.OnUi(Function() Member(Member(loSolver, "moStrategyItemGridRow"), "StrategyItem"))
            Dim loFirstLeg As Object = FrontEndSession.OnUi(Function() CType(Member(loStrategyItem, "Legs"), IList)(0))
            Dim loReason As Reflection.PropertyInfo = loFirstLeg.GetType().GetProperty("LegDisqualifyingReason")
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OnUi(Function()
                                                                                     loReason.SetValue(loFirstLeg, [Enum].Parse(loReason.PropertyType, "NoTradeSeries"))
                                                                                     CType(Member(loStrategyItem, "CalculateStrategyBasedOnBuySell"), Reflection.MethodInfo).Invoke(loStrategyItem, Nothing)
                                                                                     Return Member(loStrategyItem, "DisqualifyingReason").ToString() = "NoTradeSeries"
                                                                                 End Function)), "the strategy stays qualified")

            ' Its legs replaced (the same two ES calls, one contract) and loaded again, it listens again for a new market of
            ' that contract that is the strategy.
            Dim Listens = Function() FrontEndSession.OnUi(Function() If(CType(Member(loCall.Contract.Markets, "NewMarketDetailsEvent"), [Delegate])?.GetInvocationList(), New [Delegate]() {}).Any(Function(d) d.Target Is loStrategyItem))
            Assert.True(Listens())
            FrontEndSession.OnUi(Sub()
                                     Dim loLegs = CType(Member(loStrategyItem, "Legs"), IList)
                                     CType(Member(loStrategyItem, "AddLegs"), Reflection.MethodInfo).Invoke(loStrategyItem, {Activator.CreateInstance(loLegs.GetType(), loLegs)})
                                     CType(Member(loStrategyItem, "Init"), Reflection.MethodInfo).Invoke(loStrategyItem, {Member(loSolver, "moCalculationTimer"), False})
                                 End Sub)
            Assert.True(FrontEndSession.WaitFor(Function() CBool(Member(loStrategyItem, "IsLoaded")) AndAlso Listens()), "loaded again, it no longer listens for the contract's new markets")

            Dim loSides = FrontEndSession.OnUi(Function() New DALLEDEX.T4Grid.UserEdit.Editors.EnumEditor(Of BuySell)().Items.Cast(Of DALLEDEX.T4Grid.Configuration.EnumValue).Select(Function(v) CType(v.Value, BuySell)).ToArray())
            Assert.Equal({BuySell.Undefined, BuySell.Buy, BuySell.Sell}, loSides)
        Finally
            Trace.Listeners.Remove(loListener)
            FrontEndSession.OnUi(Sub() loSolver.Close())
        End Try
    End Sub

    ''' <summary>
    ''' Solver 2's grid editors change a leg as a user picks in the leg row's drop-down lists: Sell in its Buy/Sell
    ''' cell, the 5600 strike, the put in its Type cell (there is no 5600 put: the leg stays the call and its row
    ''' shows it), the 5250 strike, the put. Each change builds the leg again on that side and market, the
    ''' strategy (the summary row) takes it, and the one-leg strategy shows its market's bid and offer. The leg
    ''' comes from the ES options picked in Add Leg's contract picker.
    ''' </summary>
    <Fact>
    Public Sub Solver2_GridEditorsChangeTheLegAndTheStrategyFollows()
        Dim loCall As Market = Nothing
        Dim loSolver As Form = OpenSolver2(loCall)
        Dim loGrid = CType(Member(loSolver, "pgStrategies"), DALLEDEX.T4Grid.T4Grid)
        Dim loRows As IList = CType(Member(loSolver, "moStrategyLegGridRows"), IList)
        Dim loPut As Market = GetMarket(FrontEndSession.Core, "CME_EqOp", "ES", "XCME_EqOp ES (M27) P 5250")
        Try
            FrontEndSession.OnUi(Sub()
                                     PickContractWhenShown(loCall.Contract)
                                     CType(Member(loSolver, "OnAddLeg"), Reflection.MethodInfo).Invoke(loSolver, New Object() {Nothing})
                                 End Sub)
            Assert.Equal(1, FrontEndSession.OnUi(Function() loRows.Count))
            Dim loRow As Object = loRows(0)
            Dim loRowID As Object = Member(loRow, "ID")
            Dim loSummaryID As Object = Member(Member(loSolver, "moStrategyItemGridRow"), "ID")
            ' The row's leg, then the strategy's legs, each as side and market.
            Dim Legs = Function() FrontEndSession.OnUi(Function()
                                                           Dim loLegs = CType(Member(Member(Member(loSolver, "moStrategyItemGridRow"), "StrategyItem"), "Legs"), IList).Cast(Of Object)
                                                           Return String.Join(" | ", {Member(loRow, "Leg")}.Concat(loLegs).Where(Function(l) l IsNot Nothing).Select(Function(l) Member(l, "BuySell").ToString() & " " & CType(Member(l, "Market"), Market).MarketID))
                                                       End Function)
            Dim Follows = Function(psLeg As String) FrontEndSession.WaitFor(Function() Legs() = psLeg & " | " & psLeg)
            Assert.True(FrontEndSession.WaitFor(Function() Legs() Like "Buy XCME_EqOp ES (M27) C * | Buy XCME_EqOp ES (M27) C *"), Legs())

            ChooseInCell(loGrid, loRowID, "BuySell", "Sell")
            Assert.True(FrontEndSession.WaitFor(Function() Legs() Like "Sell * | Sell *"), Legs())
            ChooseInCell(loGrid, loRowID, "Strike", "5600")
            Assert.True(Follows("Sell XCME_EqOp ES (M27) C 5600"), Legs())
            ChooseInCell(loGrid, loRowID, "CallPutFuture", "Put")
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OnUi(Function() loGrid.FindRow(loRowID).GetCellDisplayValue("CallPutFuture")) = "Call"), "no 5600 put: the row shows the call again")
            Assert.True(Follows("Sell XCME_EqOp ES (M27) C 5600"), Legs())
            ChooseInCell(loGrid, loRowID, "Strike", "5250")
            ChooseInCell(loGrid, loRowID, "CallPutFuture", "Put")
            Assert.True(Follows("Sell XCME_EqOp ES (M27) P 5250"), Legs())

            Dim Cells = Function(poID As Object) FrontEndSession.OnUi(Function() String.Join(" ", {"BuySell", "Strike", "CallPutFuture", "BidPrice", "OfferPrice"}.Select(Function(c) loGrid.FindRow(poID).GetCellDisplayValue(c))))
            Dim Quote = Function() FrontEndSession.OnUi(Function() loPut.GetDepth().DisplayBestBid.Price.ToString() & " " & loPut.GetDepth().DisplayBestOffer.Price.ToString())
            Assert.True(FrontEndSession.WaitFor(Function() Cells(loRowID).StartsWith("Sell 5250 Put ") AndAlso Cells(loSummaryID) = "Sell 5250 Outright " & Quote()),
                        "leg " & Cells(loRowID) & ", summary " & Cells(loSummaryID) & ", quote " & Quote())
        Finally
            FrontEndSession.OnUi(Sub() loSolver.Close())
        End Try
    End Sub

    ''' <summary>
    ''' The saved strategies window opens on the saved strategies; RFQ switches it to the strategies quoted
    ''' by request, Saved back (Remove works on saved ones only).
    ''' </summary>
    <Fact>
    Public Sub SavedStrategies_SwitchesBetweenSavedAndRFQStrategies()
        Dim loCore As Core = FrontEndSession.Core
        FrontEndSession.OnUi(Sub() loCore.NewOptionSavedStrategyWindow(Nothing))
        Dim loForm As Form = WaitForForm("frmSavedOptionStrategies")
        Dim loSaved = CType(Member(loForm, "btnSaved"), ToolStripButton)
        Dim loRFQ = CType(Member(loForm, "btnRFQ"), ToolStripButton)
        Dim loRemove = CType(Member(loForm, "btnRemove"), ToolStripItem)
        Assert.True(FrontEndSession.OnUi(Function() loSaved.Checked AndAlso Not loRFQ.Checked AndAlso loRemove.Enabled))
        FrontEndSession.OnUi(Sub() loRFQ.PerformClick())
        Assert.True(FrontEndSession.OnUi(Function() loRFQ.Checked AndAlso Not loSaved.Checked AndAlso Not loRemove.Enabled))
        FrontEndSession.OnUi(Sub() loSaved.PerformClick())
        Assert.True(FrontEndSession.OnUi(Function() loSaved.Checked AndAlso loRemove.Enabled))
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>The ES future with its book kept, after a buy of one at its offer has filled on the session's account.</summary>
    Private Shared Function BuyOneES(ByVal poCore As Core) As Market
        Dim loFuture As Market = GetMarket(poCore, "CME_Eq", "ES", "XCME_Eq ES (M27)")
        Dim loDepth As MarketDepth = Nothing
        AddHandler loFuture.MarketDepthUpdate, Sub(m, d) loDepth = d
        loFuture.DepthSubscribe(DepthBuffer.Book_Trades, DepthLevels.All)
        Assert.True(FrontEndSession.WaitFor(Function() loDepth IsNot Nothing AndAlso loDepth.Offers.Count > 0 AndAlso loDepth.Bids.Count > 0), "no book")

        Dim loAccount As Account = poCore.Account
        Dim lbFilled As Boolean = False
        Dim loFill As Account.OrderFillEventHandler = Sub(a, p, o, t) lbFilled = True
        AddHandler loAccount.OrderFill, loFill
        Try
            Dim loSubmit As OrderSubmit = poCore.Host.AccountData.OrderSubmit(OrderSource.Unknown)
            loSubmit.Add(loAccount, loFuture, BuySell.Buy, PriceType.Limit, TimeType.Normal, 1, loDepth.Offers.GetByIndex(0).Price.Value)
            Assert.Equal(OrderSendResult.Success, FrontEndSession.OnUi(Function() loSubmit.Submit()))
            Assert.True(FrontEndSession.WaitFor(Function() lbFilled), "no fill")
        Finally
            RemoveHandler loAccount.OrderFill, loFill
        End Try
        Return loFuture
    End Function

    ''' <summary>
    ''' A fill on ES makes a position that the portfolio analyzer's slide report shows: the month's rows with
    ''' the underlying's price slid by the steps around the mid of the book and the theo P&amp;L at each step
    ''' (a loss on one side, a gain on the other), and nothing excluded.
    ''' </summary>
    <Fact>
    Public Sub PortfolioAnalyzer_PositionFromAFillShowsInTheSlideReport()
        Dim loCore As Core = FrontEndSession.Core
        Dim loFuture As Market = BuyOneES(loCore)
        ' The ES contract's futures price by the contract's default ATM price method (Strategy, the mid of
        ' the book), which the user has not changed.
        Assert.Equal(FuturesPriceCalculationType.Strategy, loFuture.Contract.UserData.ATMPriceMethod)
        Dim loAccount As Account = loCore.Account

        FrontEndSession.OnUi(Sub() loCore.NewPortfolioAnalyzerWindow(Nothing, loAccount))
        Dim loForm As Form = WaitForForm("frmOptionsAnalyzer")
        Dim loGrid = CType(Member(loForm, "grdReport"), DALLEDEX.T4Grid.T4Grid)
        Dim loExclusions = CType(Member(loForm, "grdExclusions"), DALLEDEX.T4Grid.T4Grid)
        Dim lsMonth As String = "CME_Eq_ES_20270618"
        Assert.True(FrontEndSession.WaitFor(Function() GridTexts(loGrid).Any(Function(r) r.Any(Function(c) c IsNot Nothing AndAlso c.StartsWith("TheoPL__" & lsMonth)))), "no slide rows for the ES month")
        Dim loRows = FrontEndSession.OnUi(Function() GridTexts(loGrid))
        Dim liLow As Integer = loGrid.Columns.Cast(Of DALLEDEX.T4Grid.GridColumn).ToList().FindIndex(Function(c) c.Name = "Slide_-1")
        Dim liCenter As Integer = liLow + 1
        Dim liHigh As Integer = liLow + 2
        Assert.True(liLow >= 0)

        Dim lsPrices() As String = loRows.First(Function(r) r.Any(Function(c) c IsNot Nothing AndAlso c.StartsWith("Price__" & lsMonth)))
        Dim ldMid As Double = Price.ToCash(loFuture, Price.Midpoint(loFuture.GetDepth().DisplayBestBid.Price, loFuture.GetDepth().DisplayBestOffer.Price)).Value / loFuture.PointValue
        ' (The book moves on the stand-in's ticks meanwhile.)
        Assert.InRange(Double.Parse(lsPrices(liCenter), Globalization.CultureInfo.InvariantCulture), ldMid - 10, ldMid + 10)
        Dim ldCenter As Double = Double.Parse(lsPrices(liCenter), Globalization.CultureInfo.InvariantCulture)
        Assert.True(Double.Parse(lsPrices(liLow), Globalization.CultureInfo.InvariantCulture) < ldCenter AndAlso Double.Parse(lsPrices(liHigh), Globalization.CultureInfo.InvariantCulture) > ldCenter)

        Dim lsPL() As String = loRows.First(Function(r) r.Any(Function(c) c IsNot Nothing AndAlso c.StartsWith("TheoPL__" & lsMonth)))
        Assert.NotEqual(lsPL(liLow).StartsWith("-"), lsPL(liHigh).StartsWith("-"))
        Assert.Equal(0, FrontEndSession.OnUi(Function() loExclusions.RowCount))
        FrontEndSession.OnUi(Sub() loForm.Close())
        ' A previous value whose market lookup fails is no value, not a previous price of 0.
        Assert.Null(Portfolio.PreviousValueCalculator.GetPreviousCashValue(CStr(Nothing)))
    End Sub

    ''' <summary>
    ''' The spread matrix of a contract (CL, ES) opened from the Windows menu lays out its months along both
    ''' sides with the calendar spread between them, each cell with its market's book.
    ''' </summary>
    <Theory>
    <InlineData("NYMEX", "CL", "N27", "Q27")>
    <InlineData("CME_Eq", "ES", "M27", "U27")>
    Public Sub SpreadMatrix_LaysOutTheContractsCalendarSpreads(ByVal psExchange As String, ByVal psContract As String, ByVal psNear As String, ByVal psFar As String)
        Dim loCore As Core = FrontEndSession.Core
        Dim loContract As Contract = loCore.Host.MarketData.GetContract(psExchange, psContract)
        Assert.NotNull(loContract)
        FrontEndSession.OnUi(Sub() loCore.NewSpreadMatrixWindow(Nothing, loContract, ""))
        Dim loForm As Form = WaitForForm("frmSpreadMatrix")
        Dim loGrid = CType(Member(loForm, "grdMatrix"), DALLEDEX.T4Grid.T4Grid)
        Assert.True(FrontEndSession.WaitFor(Function() GridTexts(loGrid).Any(Function(r) r.Any(Function(c) c IsNot Nothing AndAlso c.Contains("@")))), "no prices in the matrix")
        Dim loCells As List(Of String) = FrontEndSession.OnUi(Function() GridTexts(loGrid).SelectMany(Function(r) r).ToList())
        Assert.Contains(psNear, loCells)
        Assert.Contains(psFar, loCells)

        ' The spread's cell: the market under it is the near-far calendar spread.
        Dim loController = Member(loForm, "moController")
        Dim loMarkets As List(Of Market) = FrontEndSession.OnUi(Function()
                                                                     Dim loFound As New List(Of Market)
                                                                     For x As Integer = 2 To loGrid.Width - 2 Step 10
                                                                         For y As Integer = 2 To loGrid.Height - 2 Step 6
                                                                             Dim loMarket As Market = CType(loController.GetMarketAtPoint(x, y), Market)
                                                                             If loMarket IsNot Nothing AndAlso Not loFound.Contains(loMarket) Then loFound.Add(loMarket)
                                                                         Next
                                                                     Next
                                                                     Return loFound
                                                                 End Function)
        Assert.Contains(loMarkets, Function(m) m.StrategyType = StrategyType.CalendarSpread AndAlso m.Contract Is loContract)
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>
    ''' The forward curves of CL show its months in order with each month's prices under it, and its calendar
    ''' spread in the Spreads table.
    ''' </summary>
    <Fact>
    Public Sub ForwardCurves_ShowTheCLCurve()
        Dim loCore As Core = FrontEndSession.Core
        Dim loCL As Contract = loCore.Host.MarketData.GetContract("NYMEX", "CL")
        FrontEndSession.OnUi(Sub() loCore.NewForwardCurvesWindow(Nothing, loCL, ""))
        Dim loForm As Form = WaitForForm("frmForwardCurves")
        Dim loGrid = CType(Member(Member(loForm, "moDisplay"), "CurveGrid"), DALLEDEX.T4Grid.T4Grid)
        Assert.True(FrontEndSession.WaitFor(Function()
                                                Dim loRows = GridTexts(loGrid)
                                                Return loRows.Count > 1 AndAlso loRows(1).Length > 1 AndAlso Not String.IsNullOrEmpty(loRows(1)(0)) AndAlso Not String.IsNullOrEmpty(loRows(1)(1))
                                            End Function), "no curve prices")
        Dim loCells = FrontEndSession.OnUi(Function() GridTexts(loGrid))
        Assert.Equal("N27", loCells(0)(0))
        Assert.Equal("Q27", loCells(0)(1))
        For i As Integer = 0 To 1
            Dim ldPrice As Double = Double.Parse(loCells(1)(i), Globalization.CultureInfo.InvariantCulture)
            Assert.InRange(ldPrice, 60.0, 85.0)
        Next

        ' Under them the Spreads table lists the N27/Q27 calendar spread with its offer and bid (it stayed empty:
        ' the table asked for other spread types than the calendar spread's).
        Dim liSpreads As Integer = -1
        Assert.True(FrontEndSession.WaitFor(Function()
                                                loCells = FrontEndSession.OnUi(Function() GridTexts(loGrid))
                                                liSpreads = loCells.FindIndex(Function(r) r(0) = "Spreads")
                                                Return liSpreads >= 0 AndAlso loCells.Count > liSpreads + 2 AndAlso loCells(liSpreads + 2)(1) <> ""
                                            End Function), "spreads table: " & String.Join(" / ", loCells.Skip(Math.Max(liSpreads, 0)).Select(Function(r) String.Join("|", r))))
        Assert.Contains("N27", loCells(liSpreads)(1))
        Assert.Contains("Q27", loCells(liSpreads)(1))
        For i As Integer = 1 To 2
            Dim ldPrice As Double = Double.Parse(loCells(liSpreads + i)(1), Globalization.CultureInfo.InvariantCulture)
            Assert.InRange(ldPrice, -5.0, 5.0)
        Next
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>
    ''' A CL spread defined from the forward curves: Add/Edit in Custom Strategies on the N27 outright opens the
    ''' strategy definition on its template (legs on CL without markets, which the spreader refuses until they have
    ''' them); its grid lists each leg with its fixed market in the market picker, and OK with Q27 sold and N27
    ''' bought saves the spread into the spreader.
    ''' </summary>
    <Fact>
    Public Sub ForwardCurves_AddEditDefinesACLSpreadInTheDefinitionWindow()
        Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim loCore As Core = FrontEndSession.Core
        Dim loCL As Contract = loCore.Host.MarketData.GetContract("NYMEX", "CL")
        Dim loForm As Form = OpenWindow("frmForwardCurves", Sub() loCore.NewForwardCurvesWindow(Nothing, loCL, ""))
        Dim loCurve = CType(Member(Member(loForm, "moDisplay"), "CurveGrid"), DALLEDEX.T4Grid.T4Grid)
        Dim loController = Member(Member(loForm, "moDisplay"), "moGridController")
        Dim loN27 As Drawing.Point = Nothing
        Assert.True(FrontEndSession.WaitFor(Function()
                                                For x As Integer = 2 To loCurve.Width - 2 Step 10
                                                    For y As Integer = 2 To loCurve.Height - 2 Step 6
                                                        Dim loMarket As Market = CType(loController.GetMarketAtPoint(x, y), Market)
                                                        If loMarket IsNot Nothing AndAlso loMarket.MarketID = "XNYMEX CL (N27)" Then loN27 = New Drawing.Point(x, y) : Return True
                                                    Next
                                                Next
                                                Return False
                                            End Function), "N27 not on the curve")
        Dim loItem As ToolStripItem = FrontEndSession.OnUi(Function()
                                                               Cursor.Position = loCurve.PointToScreen(loN27)
                                                               GetType(ToolStripDropDown).GetMethod("OnOpening", Hidden).Invoke(loCurve.ContextMenuStrip, {New System.ComponentModel.CancelEventArgs})
                                                               Return loCurve.ContextMenuStrip.Items.Cast(Of ToolStripItem).SingleOrDefault(Function(i) i.Text = "Add/Edit in Custom Strategies")
                                                           End Function)
        Assert.NotNull(loItem)
        FrontEndSession.OnUi(Sub() loForm.BeginInvoke(New Action(Sub() GetType(ToolStripItem).GetMethod("OnClick", Hidden).Invoke(loItem, {EventArgs.Empty}))))
        Dim loEditor As Form = WaitForForm("frmSpreadDefinition2")
        Dim loGrid = CType(Member(loEditor, "SettingsGrid"), DALLEDEX.T4Grid.T4Grid)
        Dim loLegs = FrontEndSession.OnUi(Function() loGrid.Rows.Cast(Of DALLEDEX.T4Grid.GridRow).Where(Function(r) CStr(r(4)) = "Fixed Market (optional)").ToList())
        Assert.Equal(2, loLegs.Count)
        Assert.True(FrontEndSession.OnUi(Function() loGrid.Columns("Value").Width > loGrid.Columns("Parameter").Width), "no room for the values")
        Dim loCell As Drawing.Rectangle = FrontEndSession.OnUi(Function() loGrid.GetCellRect(loLegs(0), loGrid.Columns("Value")))
        Dim loClick As New MouseEventArgs(MouseButtons.Left, 1, loCell.X + loCell.Width \ 2, loCell.Y + loCell.Height \ 2, 0)
        FrontEndSession.Raise(loGrid, "OnMouseDown", loClick)
        FrontEndSession.Raise(loGrid, "OnMouseUp", loClick)
        Assert.IsType(Of T4Spreader.Configuration.Editors.MarketPickerEditor)(FrontEndSession.OnUi(Function() loGrid.ActiveEditor))

        ' The picks as the picker commits them: the first leg (sold) Q27, the second (bought) N27; then OK.
        FrontEndSession.OnUi(Sub()
                                 loGrid.EndGridEdit(True)
                                 For i As Integer = 0 To 1
                                     CType(loLegs(i)(2), DALLEDEX.T4Grid.Configuration.ConfigParameter).UpdateValue(New T4Spreader.Configuration.Editors.MarketPickerEditor.MarketPickerValue("NYMEX", "CL", If(i = 0, "XNYMEX CL (Q27)", "XNYMEX CL (N27)")))
                                 Next
                                 loEditor.BeginInvoke(New Action(Sub() GetType(Control).GetMethod("OnClick", Hidden).Invoke(Member(loEditor, "btnOK"), {EventArgs.Empty})))
                             End Sub)
        Dim loSpread As T4Spreader.Defintion.SpreadDefinition = Nothing
        Assert.True(FrontEndSession.WaitFor(Function()
                                                loSpread = T4Spreader.Spreader.SpreadDefinitions.FirstOrDefault(Function(d) d.SyntheticID = "SM_NYMEX_CL")
                                                Return loSpread IsNot Nothing
                                            End Function), "spread not saved")
        Assert.Equal({"XNYMEX CL (Q27)", "XNYMEX CL (N27)"}, loSpread.Legs.Select(Function(l) l.MarketID).ToArray())
        Assert.Equal("-L1 + L2", loSpread.StrategyFormula)
        Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms("frmSpreadDefinition2").Count = 0), "definition window still open")
        T4Spreader.Spreader.DeleteSpread(loSpread, True)
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>
    ''' The workspace keeps the spread matrix and the forward curves with their contract: each window's element
    ''' from the saved workspace opens the window again on CL.
    ''' </summary>
    <Fact>
    Public Sub Workspace_BringsBackTheSpreadMatrixAndTheForwardCurvesOnTheirContract()
        Dim loCore As Core = FrontEndSession.Core
        Dim loCL As Contract = loCore.Host.MarketData.GetContract("NYMEX", "CL")
        For Each lsKind As String In {"SpreadMatrix", "ForwardCurves"}
            Dim lsClass As String = "frm" & lsKind
            Dim lsElement As String = lsKind
            Dim loOpen As Action(Of Xml.XmlNode, Contract) = If(lsKind = "SpreadMatrix",
                Sub(n As Xml.XmlNode, c As Contract) loCore.NewSpreadMatrixWindow(n, c, ""),
                Sub(n As Xml.XmlNode, c As Contract) loCore.NewForwardCurvesWindow(n, c, ""))
            For Each loOld As Form In FrontEndSession.OpenForms(lsClass)
                FrontEndSession.OnUi(Sub() loOld.Close())
            Next
            FrontEndSession.OnUi(Sub() loOpen(Nothing, loCL))
            Dim loForm As Form = WaitForForm(lsClass)
            Dim loNode As Xml.XmlNode = FrontEndSession.OnUi(Function() loCore.CreateUserSettings().DocumentElement.SelectSingleNode(lsElement))
            Assert.NotNull(loNode)
            FrontEndSession.OnUi(Sub() loForm.Close())
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms(lsClass).Count = 0), lsClass & " not closed")

            FrontEndSession.OnUi(Sub() loOpen(loNode, Nothing))
            loForm = WaitForForm(lsClass)
            Dim loShown As Contract = If(lsKind = "SpreadMatrix",
                CType(Member(Member(loForm, "moController"), "Contract"), Contract),
                CType(Member(Member(loForm, "moDisplay"), "Contract"), Contract))
            Assert.Same(loCL, loShown)
            FrontEndSession.OnUi(Sub() loForm.Close())
        Next
    End Sub

    ''' <summary>
    ''' The spreader manager lists the spreader's strategy definitions (a CL N27/Q27 spread) with their
    ''' legs, and Delete takes the selected one out of the spreader.
    ''' </summary>
    <Fact>
    Public Sub SpreaderManager_ListsTheSpreaderDefinitionsAndDeletesOne()
        Dim loCore As Core = FrontEndSession.Core
        Dim loCL As Contract = loCore.Host.MarketData.GetContract("NYMEX", "CL")
        Dim lsKey As String = "SM_Test_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim loDefinition As T4Spreader.Defintion.SpreadDefinition = New T4Spreader.Defintion.SpreadDefinition(lsKey)
        For Each lsMarket As String In {"XNYMEX CL (N27)", "XNYMEX CL (Q27)"}
            GetMarket(loCore, loCL.ExchangeID, loCL.ContractID, lsMarket)
            Dim loLeg As New T4Spreader.Defintion.SpreadLegDefinition(loCL.ExchangeID, loCL.ContractID, lsMarket)
            loLeg.LegSide = If(lsMarket.Contains("N27"), BuySell.Buy, BuySell.Sell)
            loLeg.TradeRatio = 1
            loLeg.LegMultiplier = 1
            loDefinition.AddLeg(loLeg)
        Next
        loDefinition.Description = "CL test spread"
        Dim lsError As String = FrontEndSession.OnUi(Function() T4Spreader.Spreader.AddUpdateSpread(loDefinition, True))
        Assert.True(String.IsNullOrEmpty(lsError), lsError)

        FrontEndSession.OnUi(Sub() loCore.Forms.NewWindow(New WindowStartupParams(T4ClientWindow.SpreaderManager), True))
        Dim loForm As Form = WaitForForm("frmSpreaderManager")
        Dim loList = CType(Member(loForm, "lvDefinitions"), ListView)
        Assert.True(FrontEndSession.WaitFor(Function() loList.Items.ContainsKey(loDefinition.SyntheticID)), "definition not listed")
        Assert.Equal("2", FrontEndSession.OnUi(Function() loList.Items(loDefinition.SyntheticID).SubItems(2).Text))

        ' The strategies go with the shared settings (saved at exit) and come back from them at login.
        FrontEndSession.OnUi(Sub() loCore.SaveUserSettings(SharedUserSettingsType.ClientSpreader, True))
        Dim loShared As New Xml.XmlDocument
        loShared.LoadXml(IO.File.ReadAllText(loCore.Host.GetDataPath() & "\UserSettings\" & loCore.Host.UserData.Username & "_SharedSettings.xml"))
        Assert.NotNull(loShared.SelectSingleNode("//ClientSpreader/Spread[@id='" & loDefinition.SyntheticID & "']"))
        T4Spreader.Spreader.DeleteSpread(loDefinition, True)
        Assert.True(FrontEndSession.WaitFor(Function() Not loList.Items.ContainsKey(loDefinition.SyntheticID)), "definition still listed")
        FrontEndSession.OnUi(Sub() GetType(Core).GetMethod("LoadSharedUserSettings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(loCore, Nothing))
        Assert.True(FrontEndSession.WaitFor(Function() loList.Items.ContainsKey(loDefinition.SyntheticID)), "definition not restored")

        FrontEndSession.OnUi(Sub()
                                 loList.Items(loDefinition.SyntheticID).Selected = True
                                 CType(Member(loForm, "bbDelete"), Button).PerformClick()
                             End Sub)
        ' (The spreader keeps a deleted definition disabled, so its ID stays taken.)
        Assert.DoesNotContain(T4Spreader.Spreader.SpreadDefinitions, Function(d) d.SyntheticID = loDefinition.SyntheticID)
        Assert.False(FrontEndSession.OnUi(Function() loList.Items.ContainsKey(loDefinition.SyntheticID)))
        FrontEndSession.OnUi(Sub() loCore.SaveUserSettings(SharedUserSettingsType.ClientSpreader, True))
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>The one solver, opened by Send to Solver on the ES call of the strike, once it shows the strategy's delta.</summary>
    Private Shared Function SolverOn(ByVal poCore As Core, ByVal psStrike As String) As Form
        Dim loOption As Market = GetMarket(poCore, "CME_EqOp", "ES", "XCME_EqOp ES (M27) C " & psStrike)
        FrontEndSession.OnUi(Sub() poCore.OptionStrategySolverDialog(loOption))
        Dim loSolver As Form = WaitForForm("frmOptionStrategySolver")
        Assert.True(FrontEndSession.WaitFor(Function() CType(Member(loSolver, "btnTheoDelta"), ToolStripItem).Text.Trim() <> ""), "no delta")
        Return loSolver
    End Function

    ''' <summary>
    ''' The solver's market and delta buttons: a click on the offer opens the strategy's trade card; one on the delta
    ''' covers the call with the future (a leg of the ES future, sold against the call's delta).
    ''' </summary>
    <Fact>
    Public Sub Solver_OfferOpensTheTradeCardAndDeltaCoversWithTheFuture()
        Dim loCore As Core = FrontEndSession.Core
        Dim loFuture As Market = GetMarket(loCore, "CME_Eq", "ES", "XCME_Eq ES (M27)")
        Dim loSolver As Form = SolverOn(loCore, "5250")
        Dim loConfig As Object = Member(loSolver, "moConfig")
        Dim lbConfirms As Boolean = loConfig.DisableConfirms
        Dim liCards As Integer = FrontEndSession.OpenForms("frmTradeCard").Count
        Try
            Raise(Member(loSolver, "btnOfferPrice"), "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0))
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms("frmTradeCard").Count = liCards + 1), "no trade card")
            FrontEndSession.OnUi(Sub() loConfig.DisableConfirms = True)
            Raise(Member(loSolver, "btnTheoDelta"), "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0))
            Dim loEditors As IList = CType(Member(loSolver, "moLegEditors"), IList)
            Assert.True(FrontEndSession.WaitFor(Function() loEditors.Count = 2), "no future leg")
            Dim loLeg As Object = FrontEndSession.OnUi(Function() Member(loEditors(1), "Leg"))
            Assert.Equal(loFuture.MarketID, CType(Member(loLeg, "Market"), Market).MarketID)
            Assert.Equal(BuySell.Sell, CType(Member(loLeg, "BuySell"), BuySell))
        Finally
            FrontEndSession.OnUi(Sub() loConfig.DisableConfirms = lbConfirms)
            For Each loCard As Form In FrontEndSession.OpenForms("frmTradeCard")
                FrontEndSession.OnUi(Sub() loCard.Close())
            Next
            FrontEndSession.OnUi(Sub() loSolver.Close())
        End Try
    End Sub

    ''' <summary>
    ''' The solver's template buttons: with a second call of the expiry the legs have two templates, one in force;
    ''' checking the other button applies its template to the legs.
    ''' </summary>
    <Fact>
    Public Sub Solver_CheckingATemplateButtonAppliesItsTemplate()
        Dim loCore As Core = FrontEndSession.Core
        Dim loSolver As Form = SolverOn(loCore, "5000")
        Dim loSecond As Market = GetMarket(loCore, "CME_EqOp", "ES", "XCME_EqOp ES (M27) C 5250")
        Dim loButtons = {CType(Member(loSolver, "btnStrategyTemplate1"), ToolStripButton), CType(Member(loSolver, "btnStrategyTemplate2"), ToolStripButton)}
        Dim lfTemplate = Function() FrontEndSession.OnUi(Function() Member(Member(loSolver, "moStrategyItem"), "Template"))
        Try
            FrontEndSession.OnUi(Sub() CType(Member(loSolver, "AddLeg"), Reflection.MethodInfo).Invoke(loSolver, {loSecond, Nothing, "", BuySell.Buy}))
            Assert.True(FrontEndSession.WaitFor(Function() loButtons.All(Function(b) b.Tag IsNot Nothing) AndAlso loButtons.Any(Function(b) b.Tag Is lfTemplate())),
                        "templates " & FrontEndSession.OnUi(Function() String.Join(", ", loButtons.Select(Function(b) b.Text))))
            Dim loOther As ToolStripButton = FrontEndSession.OnUi(Function() loButtons.First(Function(b) b.Tag IsNot lfTemplate()))
            FrontEndSession.OnUi(Sub() loOther.PerformClick())
            Assert.True(FrontEndSession.WaitFor(Function() lfTemplate() Is loOther.Tag), "the checked template is not applied")
        Finally
            FrontEndSession.OnUi(Sub() loSolver.Close())
        End Try
    End Sub

    ''' <summary>
    ''' The solver's layout: a larger tool strip font makes the top panel keep room for the taller strips; a closed
    ''' solver leaves its size in the solver settings, for the next one.
    ''' </summary>
    <Fact>
    Public Sub Solver_TopPanelFollowsTheToolStripAndClosingKeepsTheSize()
        Dim loCore As Core = FrontEndSession.Core
        Dim loSolver As Form = SolverOn(loCore, "5250")
        Dim loConfig As Object = Member(loSolver, "moConfig")
        Dim loSize As New Drawing.Size(loConfig.OrginalWidth, loConfig.OrginalHeight)
        Dim liSplitter As Integer = loConfig.OrginalSplitterDistance
        Dim loSplitter = CType(Member(loSolver, "scSplitter"), SplitContainer)
        Dim loStrips = {"tsTools", "tsSolvedName", "tsResults", "tsMarket"}.Select(Function(n) CType(Member(loSolver, n), ToolStrip)).ToList()
        Try
            Dim liBefore As Integer = FrontEndSession.OnUi(Function() loSplitter.Panel1MinSize)
            FrontEndSession.OnUi(Sub() loStrips(0).Font = New Drawing.Font(loStrips(0).Font.FontFamily, 20))
            Assert.True(FrontEndSession.WaitFor(Function() loSplitter.Panel1MinSize > liBefore AndAlso loSplitter.Panel1MinSize = loStrips.Sum(Function(s) s.Height)),
                        "top panel's least size " & FrontEndSession.OnUi(Function() loSplitter.Panel1MinSize & " for strips of " & loStrips.Sum(Function(s) s.Height)))
            Dim loClosed As Drawing.Size = FrontEndSession.OnUi(Function()
                                                                    loSolver.Size = New Drawing.Size(loSolver.Width + 37, loSolver.Height + 23)
                                                                    Dim loAt As Drawing.Size = loSolver.Size
                                                                    loSolver.Close()
                                                                    Return loAt
                                                                End Function)
            Assert.Equal(loClosed, New Drawing.Size(loConfig.OrginalWidth, loConfig.OrginalHeight))
        Finally
            FrontEndSession.OnUi(Sub()
                                     If Not loSolver.IsDisposed Then loSolver.Close()
                                     loConfig.OrginalWidth = loSize.Width
                                     loConfig.OrginalHeight = loSize.Height
                                     loConfig.OrginalSplitterDistance = liSplitter
                                 End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' The analyzer's menus are for the cell pressed: on the ES month's row of the month slide, trading the contract,
    ''' no model management or solver leg (a future); the exclusions' menu does not open without an excluded market.
    ''' </summary>
    <Fact>
    Public Sub PortfolioAnalyzer_MenusOfferWhatThePressedRowHolds()
        Dim loCore As Core = FrontEndSession.Core
        BuyOneES(loCore)
        FrontEndSession.OnUi(Sub() loCore.NewPortfolioAnalyzerWindow(Nothing, loCore.Account))
        Dim loForm As Form = WaitForForm("frmOptionsAnalyzer")
        Try
            Dim loGrid = CType(Member(loForm, "grdReport"), DALLEDEX.T4Grid.T4Grid)
            FrontEndSession.OnUi(Sub() Member(loForm, "ddTabs").SelectItem("SlideMonth"))
            Dim loRow As DALLEDEX.T4Grid.GridRow = Nothing
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    loGrid.ExpandAllGroups()
                                                    loRow = loGrid.Rows.VisibleRows.Cast(Of DALLEDEX.T4Grid.GridRow).FirstOrDefault(Function(r) r.RowData(0) IsNot Nothing AndAlso r.RowData(0).ContractID = "ES" AndAlso r.RowData(0).FutureOption.ToString() = "Future")
                                                    Return loRow IsNot Nothing
                                                End Function), "no row of the ES future")
            Dim loAt As Drawing.Point = FrontEndSession.OnUi(Function()
                                                                 loGrid.ScrollToRow(loRow, DALLEDEX.T4Grid.ScrollToRowMethod.Middle)
                                                                 Dim loRect = loGrid.GetCellRect(loRow, loGrid.Columns.Cast(Of DALLEDEX.T4Grid.GridColumn).First(Function(c) c.Visible))
                                                                 Return New Drawing.Point(loRect.X + loRect.Width \ 2, loRect.Y + loRect.Height \ 2)
                                                             End Function)
            Raise(loGrid, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, loAt.X, loAt.Y, 0))
            Dim loMenu = CType(Member(loForm, "mnuContext"), ContextMenuStrip)
            FrontEndSession.OnUi(Sub() loMenu.Show(loGrid, loAt))
            Dim lfShown = Function(psItem As String) FrontEndSession.OnUi(Function() CType(Member(loForm, psItem), ToolStripItem).Available)
            Assert.True(lfShown("mnuTradeContract"), "no Trade Contract")
            Assert.False(lfShown("mnuModelManagement"), "Model Management for a future")
            Assert.False(lfShown("mnuAddToSolver"), "Add Leg to Solver for a future")
            FrontEndSession.OnUi(Sub() loMenu.Close())

            Dim loExclusions = CType(Member(loForm, "grdExclusions"), DALLEDEX.T4Grid.T4Grid)
            Raise(loExclusions, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 2, 2, 0))
            Dim loMenuEx = CType(Member(loForm, "mnuContextEx"), ContextMenuStrip)
            FrontEndSession.OnUi(Sub() loMenuEx.Show(loExclusions, New Drawing.Point(2, 2)))
            Assert.False(FrontEndSession.OnUi(Function() loMenuEx.Visible), "the exclusions' menu opened on no excluded market")
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>The analyzer's header grows with its tab strip (a larger tab font), so the tabs are not cut off.</summary>
    <Fact>
    Public Sub PortfolioAnalyzer_HeaderGrowsWithTheTabStrip()
        Dim loCore As Core = FrontEndSession.Core
        FrontEndSession.OnUi(Sub() loCore.NewPortfolioAnalyzerWindow(Nothing, loCore.Account))
        Dim loForm As Form = WaitForForm("frmOptionsAnalyzer")
        Try
            Dim loTabs = CType(Member(loForm, "ddTabs"), Control)
            Dim loHeader = CType(Member(loForm, "pnlHeader"), Control)
            FrontEndSession.OnUi(Sub() loTabs.Font = New Drawing.Font(loTabs.Font.FontFamily, 18))
            Assert.True(FrontEndSession.WaitFor(Function() loTabs.Height > 30 AndAlso loHeader.Height = loTabs.Height),
                        "header " & FrontEndSession.OnUi(Function() loHeader.Height & " for tabs of " & loTabs.Height))
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' A nearest adjacent strategy on two whole contracts (ES against NQ, no fixed markets) gets a spreader market
    ''' for each expiry the contracts share: Jun27 against Jun27, then Sep27 against Sep27.
    ''' </summary>
    <Fact>
    Public Sub SpreaderManager_NearestAdjacentStrategyPairsEachExpiryOfItsContracts()
        ' The session's login hands the spreader its host; the legs' contracts arrive after the login.
        Assert.NotNull(FrontEndSession.Core)
        Assert.True(FrontEndSession.WaitFor(Function() T4Spreader.Spreader.Host.MarketData.GetContract("CME_Eq", "ES") IsNot Nothing AndAlso
                                                       T4Spreader.Spreader.Host.MarketData.GetContract("CME_Eq", "NQ") IsNot Nothing), "no ES or NQ")
        Dim loDefinition As New T4Spreader.Defintion.SpreadDefinition("SM_NA_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        loDefinition.Description = "ES-NQ nearest adjacent"
        loDefinition.MarketGeneration = T4Spreader.MarketGeneration.NearestAdjacentExpiries
        loDefinition.AddLeg(New T4Spreader.Defintion.SpreadLegDefinition("CME_Eq", "ES") With {.LegSide = BuySell.Buy})
        loDefinition.AddLeg(New T4Spreader.Defintion.SpreadLegDefinition("CME_Eq", "NQ") With {.LegSide = BuySell.Sell})
        Dim lsError As String = FrontEndSession.OnUi(Function() T4Spreader.Spreader.AddUpdateSpread(loDefinition, True))
        Assert.True(String.IsNullOrEmpty(lsError), lsError)
        Try
            ' The spreader's exchange is on the host it was first given (the program logs in once; the tests more often).
            Dim loContract = CType(T4Spreader.Spreader.Host.MarketData.Exchanges(loDefinition.SpreadGroup), T4Spreader.API.SpreaderExchange).GetSpreaderContract(loDefinition)
            Assert.Equal(2, loContract.CreateMarketList())
            Assert.Equal({"XCME_Eq ES (M27) XCME_Eq NQ (M27)", "XCME_Eq ES (U27) XCME_Eq NQ (U27)"},
                         loContract.CreatedMarkets.Select(Function(m) m.Legs(0).MarketID & " " & m.Legs(1).MarketID).ToArray())
        Finally
            T4Spreader.Spreader.DeleteSpread(loDefinition, True)
        End Try
    End Sub

    ''' <summary>
    ''' A template saved as a plain strategy (the template's copy, no longer a template) is added under a new ID with
    ''' its own spreader contract; the template's contract keeps the template.
    ''' </summary>
    <Fact>
    Public Sub SpreaderManager_ATemplateSavedAsAStrategyGetsItsOwnContract()
        Assert.NotNull(FrontEndSession.Core)
        Dim loTemplate As New T4Spreader.Defintion.SpreadDefinition("SM_T_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        loTemplate.Description = "CL calendar template"
        loTemplate.Template = T4Spreader.StrategyTemplate.UserDefined
        loTemplate.AddLeg(New T4Spreader.Defintion.SpreadLegDefinition("NYMEX", "CL", "XNYMEX CL (N27)") With {.LegSide = BuySell.Buy})
        loTemplate.AddLeg(New T4Spreader.Defintion.SpreadLegDefinition("NYMEX", "CL", "XNYMEX CL (Q27)") With {.LegSide = BuySell.Sell})
        Dim lsError As String = FrontEndSession.OnUi(Function() T4Spreader.Spreader.AddUpdateSpread(loTemplate, True))
        Assert.True(String.IsNullOrEmpty(lsError), lsError)
        Dim loStrategy As T4Spreader.Defintion.SpreadDefinition = loTemplate.Copy(loTemplate.SyntheticID)
        loStrategy.Template = T4Spreader.StrategyTemplate.None
        Dim loExchange = CType(T4Spreader.Spreader.Host.MarketData.Exchanges(loTemplate.SpreadGroup), T4Spreader.API.SpreaderExchange)
        Dim loSaved As T4Spreader.Defintion.SpreadDefinition = Nothing
        Try
            lsError = FrontEndSession.OnUi(Function() T4Spreader.Spreader.AddUpdateSpread(loStrategy, True))
            Assert.True(String.IsNullOrEmpty(lsError), lsError)
            loSaved = T4Spreader.Spreader.SpreadDefinitions.Single(Function(d) d.Description = loTemplate.Description AndAlso d.Template = T4Spreader.StrategyTemplate.None)
            Assert.NotEqual(loTemplate.SyntheticID, loSaved.SyntheticID)
            Dim loContract As T4Spreader.API.SpreaderContract = loExchange.GetSpreaderContract(loSaved)
            Assert.NotNull(loContract)
            Assert.Same(loSaved, loContract.SpreadDefinition)
            Assert.Equal(T4Spreader.StrategyTemplate.UserDefined, loExchange.GetSpreaderContract(loTemplate).SpreadDefinition.Template)
        Finally
            If loSaved IsNot Nothing Then T4Spreader.Spreader.DeleteSpread(loSaved, True)
            T4Spreader.Spreader.DeleteSpread(loTemplate, True)
            loExchange.RemoveSpreadContract(loTemplate)
        End Try
    End Sub

End Class
