Imports System.Windows.Forms
Imports DALLEDEX
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Chart.ChartData.DataInspection
Imports DALLEDEX.T4Screen2
Imports Xunit
Imports VBTests.FrontEndSession

''' <summary>
''' 019 (the front-end), market windows: quote board, market history, chart, market profile, news and
''' the indicator calendar, opened as the main window opens them, against the stand-in (ES, NQ, CL;
''' its books trade every half second).
''' </summary>
Public Class FrontEndMarketTests

    Private Const ES As String = "XCME_Eq ES (M27)"



    Private Shared Function FindOfType(Of T As Control)(ByVal poParent As Control) As T
        For Each loChild As Control In poParent.Controls
            If TypeOf loChild Is T Then Return CType(loChild, T)
            Dim loFound As T = FindOfType(Of T)(loChild)
            If loFound IsNot Nothing Then Return loFound
        Next
        Return Nothing
    End Function

    Private Shared Function Cell(ByVal poGrid As DALLEDEX.T4Grid.T4Grid, ByVal piRow As Integer, ByVal psColumn As String) As String
        Return FrontEndSession.OnUi(Function() If(poGrid.Rows.Count > piRow, poGrid.Rows(piRow).GetCellDisplayValue(psColumn), Nothing))
    End Function

    ''' <summary>
    ''' A market handed to a new quote board lands on its first tab as a row that fills with the
    ''' stand-in's bid, offer and last trade, and the prices move as the book trades.
    ''' </summary>
    <Fact>
    Public Sub QuoteBoard_AddedMarketShowsTheStandInsPricesAsTheyTick()
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        Dim loForm As Form = OpenWindow("frmQuoteBoard", Sub() loCore.NewQuoteBoardWindow(New List(Of Market) From {loMarket}, Nothing))
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "pgMarkets")
        Try
            Assert.True(FrontEndSession.WaitFor(Function() loGrid.Rows.Count = 1 AndAlso Not String.IsNullOrEmpty(loGrid.Rows(0).GetCellDisplayValue("BestBidPrice"))), "no row with a bid")
            Assert.Equal("E-mini S&P 500 M27", Cell(loGrid, 0, "Contract") & " " & Cell(loGrid, 0, "Market"))
            Dim lsFirst As String = Cell(loGrid, 0, "BestBidPrice") & "/" & Cell(loGrid, 0, "BestOfferPrice") & "/" & Cell(loGrid, 0, "LastTradePrice") & "/" & Cell(loGrid, 0, "TotalTradedVolume")
            ' The bid is under the offer, both written as prices (ES trades in quarters).
            Dim ldBid As Decimal = Decimal.Parse(Cell(loGrid, 0, "BestBidPrice"), Globalization.CultureInfo.InvariantCulture)
            Dim ldOffer As Decimal = Decimal.Parse(Cell(loGrid, 0, "BestOfferPrice"), Globalization.CultureInfo.InvariantCulture)
            Assert.True(ldBid < ldOffer, lsFirst)
            Assert.Equal(0D, ldBid Mod 0.25D)
            Assert.True(FrontEndSession.WaitFor(Function() lsFirst <> loGrid.Rows(0).GetCellDisplayValue("BestBidPrice") & "/" & loGrid.Rows(0).GetCellDisplayValue("BestOfferPrice") & "/" & loGrid.Rows(0).GetCellDisplayValue("LastTradePrice") & "/" & loGrid.Rows(0).GetCellDisplayValue("TotalTradedVolume")), "prices did not move")
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' A quote board kept in the workspace comes back with its markets (as a restored workspace opens it).
    ''' </summary>
    <Fact>
    Public Sub QuoteBoard_ComesBackFromItsSavedSettingsWithItsMarkets()
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        Dim loForm As frmCore = CType(OpenWindow("frmQuoteBoard", Sub() loCore.NewQuoteBoardWindow(New List(Of Market) From {loMarket}, Nothing)), frmCore)
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "pgMarkets")
        Assert.True(FrontEndSession.WaitFor(Function() loGrid.Rows.Count = 1), "no row")
        Dim loDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlElement = loDoc.CreateElement("QuoteBoard")
        loDoc.AppendChild(loNode)
        FrontEndSession.OnUi(Sub()
                                 loForm.SaveSettings(loNode)
                                 loForm.Close()
                             End Sub)

        loForm = CType(OpenWindow("frmQuoteBoard", Sub() loCore.NewQuoteBoardWindow(loNode)), frmCore)
        loGrid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "pgMarkets")
        Try
            Assert.True(FrontEndSession.WaitFor(Function() loGrid.Rows.Count = 1 AndAlso Not String.IsNullOrEmpty(loGrid.Rows(0).GetCellDisplayValue("BestBidPrice"))), "not restored: " & loNode.OuterXml)
            Assert.Equal("E-mini S&P 500 M27", Cell(loGrid, 0, "Contract") & " " & Cell(loGrid, 0, "Market"))
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' Opened on a contract alone (as from the Windows menu), market history follows the contract's
    ''' front month and lists the stand-in's trades, newest first, with their side and traded volume.
    ''' </summary>
    <Fact>
    Public Sub MarketHistory_ListsTheFrontMonthsTradesNewestFirst()
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        Dim loForm As Form = OpenWindow("frmMarketHistory", Sub() loCore.NewMarketHistoryWindow(Nothing, loMarket.Contract, ""))
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "pgTrades")
        Try
            Assert.True(FrontEndSession.WaitFor(Function() loGrid.Rows.Count >= 3, 30000), "trades: " & loGrid.Rows.Count)
            Assert.Contains("M27", FrontEndSession.OnUi(Function() loForm.Text))
            Dim loRows As List(Of GridRow) = FrontEndSession.OnUi(Function() loGrid.Rows.VisibleRows.Cast(Of GridRow).ToList())
            Dim loTimes As List(Of Date) = FrontEndSession.OnUi(Function() loRows.Select(Function(r) CDate(r(0))).ToList())
            Assert.Equal(loTimes.OrderByDescending(Function(t) t).ToList(), loTimes)
            FrontEndSession.OnUi(Sub()
                                     For Each loRow As GridRow In loRows
                                         Assert.Contains(CStr(loRow(3)), {"Bid", "Offer"})
                                         Assert.True(CInt(loRow(2)) > 0)
                                         Assert.Equal(0D, Decimal.Parse(CStr(loRow(1)), Globalization.CultureInfo.InvariantCulture) Mod 0.25D)
                                     Next
                                     ' The traded volume grows from one trade to the next.
                                     Assert.True(CInt(loRows(0)(4)) > CInt(loRows(loRows.Count - 1)(4)))
                                 End Sub)
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' A market history saved with a volume filter leaves out the trades smaller than it.
    ''' </summary>
    <Fact>
    Public Sub MarketHistory_VolumeFilterLeavesOutSmallerTrades()
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        Dim loDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlElement = loDoc.CreateElement("MarketHistory")
        loDoc.AppendChild(loNode)
        DALLEDEX.T4Grid.Configuration.ConfigUtil.SaveConfigSettings(New MarketHistory.Config.MarketHistoryConfig With {.VolumeFilter = 4}, loNode)
        Dim loForm As Form = OpenWindow("frmMarketHistory", Sub() loCore.NewMarketHistoryWindow(loNode, loMarket.Contract, ES))
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "pgTrades")
        Try
            ' The stand-in's book trades 1 to 5 lots a time (more when an order takes several levels): none under 4 is listed.
            Assert.True(FrontEndSession.WaitFor(Function() loGrid.Rows.Count >= 2, 40000), "trades: " & loGrid.Rows.Count)
            Dim liVolumes As List(Of Integer) = FrontEndSession.OnUi(Function() loGrid.Rows.Cast(Of GridRow).Select(Function(r) CInt(r(2))).ToList())
            Assert.All(liVolumes, Sub(v) Assert.True(v >= 4, v.ToString))
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' A chart opened on a contract and market charts that market: the trades the stand-in's book makes
    ''' build its bars, which it draws, and the window names the market.
    ''' </summary>
    <Fact>
    Public Sub Chart_BuildsBarsFromTheMarketsTrades()
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        Dim loForm As Form = OpenWindow("frmChart", Sub() loCore.NewChartWindow(Nothing, loMarket.Contract, ES))
        Try
            Dim loChart As T4Chart.TradeChart = FrontEndSession.OnUi(Function() FindOfType(Of T4Chart.TradeChart)(loForm))
            Dim loGrid As DALLEDEX.T4Grid.T4Grid = FrontEndSession.OnUi(Function() New DALLEDEX.T4Grid.T4Grid)
            Dim loController As T4Chart.ChartData.DataInspection.DataInspectionGridController = FrontEndSession.OnUi(Function() loChart.GetDataInspectionGridController(loGrid))
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    loController.Refresh()
                                                    Return loGrid.RowCount >= 1
                                                End Function, 30000), "no bars")
            Assert.Contains("M27", FrontEndSession.OnUi(Function() loForm.Text))
            FrontEndSession.OnUi(Sub()
                                     Dim ldHigh As Double = loChart.PrimaryMarket.DisplayToPrice(loGrid.Rows(0).GetCellDisplayValue("High"))
                                     Dim ldLow As Double = loChart.PrimaryMarket.DisplayToPrice(loGrid.Rows(0).GetCellDisplayValue("Low"))
                                     Assert.True(ldHigh >= ldLow)
                                 End Sub)
            ' The chart draws each of its bars, the newest (live) one too: one vertical line each at the right of the plot, dark
            ' or (a bar that closed down) red, for each bar of more than one price (a bar of one price is a dash).
            Dim liBars As Integer, liDrawn As Integer
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OnUi(Function()
                                                                                    Dim loBars As Object = FrontEndSession.Member(loChart, "mPrimaryBars")
                                                                                    Dim loData As Object = loBars.GetType().GetProperty("BarData", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).GetValue(loBars)
                                                                                    liBars = Enumerable.Range(0, CInt(loData.Count)).Count(Function(i) loData(i).High > loData(i).Low)
                                                                                    Dim loPlot As System.Drawing.RectangleF = CType(FrontEndSession.Member(FrontEndSession.Member(loChart, "mMainPanel"), "mLayout"), Object).PlotAreaRect
                                                                                    liDrawn = 0
                                                                                    Using loBmp As New System.Drawing.Bitmap(loChart.Width, loChart.Height)
                                                                                        loChart.DrawToBitmap(loBmp, New System.Drawing.Rectangle(0, 0, loChart.Width, loChart.Height))
                                                                                        Dim lbInBar As Boolean = False
                                                                                        For x As Integer = CInt(loPlot.Right) - 150 To CInt(loPlot.Right) - 3
                                                                                            Dim liDark As Integer = 0
                                                                                            For y As Integer = CInt(loPlot.Top) + 80 To CInt(loPlot.Bottom) - 3
                                                                                                Dim loPixel As System.Drawing.Color = loBmp.GetPixel(x, y)
                                                                                                If loPixel.GetBrightness() < 0.6 Then liDark += 1
                                                                                            Next
                                                                                            If liDark >= 3 AndAlso Not lbInBar Then liDrawn += 1
                                                                                            lbInBar = liDark >= 3
                                                                                        Next
                                                                                    End Using
                                                                                    Return liBars > 0 AndAlso liDrawn = liBars
                                                                                End Function)), "bars " & liBars & ", drawn " & liDrawn)
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' The chart's tab strip lists the contract's markets; picking another one charts that market and
    ''' the window names it.
    ''' </summary>
    <Fact>
    Public Sub Chart_AMarketTabChartsThatMarket()
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        Dim loForm As Form = OpenWindow("frmChart", Sub() loCore.NewChartWindow(Nothing, loMarket.Contract, ES))
        Try
            Dim loChart As T4Chart.TradeChart = FrontEndSession.OnUi(Function() FindOfType(Of T4Chart.TradeChart)(loForm))
            Dim loTabs As ToolStrip = FrontEndSession.OnUi(Function() FindOfType(Of ToolStrip)(FindOfType(Of ContractTab)(loForm)))
            Dim loU27 As ToolStripButton = Nothing
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    loU27 = loTabs.Items.OfType(Of ToolStripButton).FirstOrDefault(Function(b) b.Text.EndsWith("U27"))
                                                    Return loU27 IsNot Nothing AndAlso loChart.PrimaryMarket IsNot Nothing
                                                End Function), "no U27 tab")
            Assert.Contains("M27", FrontEndSession.OnUi(Function() loChart.PrimaryMarket.Description))
            FrontEndSession.OnUi(Sub() loU27.PerformClick())
            Assert.True(FrontEndSession.WaitFor(Function() loChart.PrimaryMarket.Description.Contains("U27") AndAlso loForm.Text.Contains("U27")), FrontEndSession.OnUi(Function() loChart.PrimaryMarket.Description & " / " & loForm.Text))
            Assert.True(FrontEndSession.OnUi(Function() loU27.Checked))
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' A chart kept in the workspace comes back on the market it showed (not the contract's front month).
    ''' </summary>
    <Fact>
    Public Sub Chart_ComesBackFromItsSavedSettingsOnItsMarket()
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        Dim loForm As frmCore = CType(OpenWindow("frmChart", Sub() loCore.NewChartWindow(Nothing, loMarket.Contract, "XCME_Eq ES (U27)")), frmCore)
        Dim loChart As T4Chart.TradeChart = FrontEndSession.OnUi(Function() FindOfType(Of T4Chart.TradeChart)(loForm))
        Assert.True(FrontEndSession.WaitFor(Function() loChart.PrimaryMarket IsNot Nothing AndAlso loChart.PrimaryMarket.Description.Contains("U27")), "U27 not charted")
        Dim loDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlElement = loDoc.CreateElement("Chart")
        loDoc.AppendChild(loNode)
        FrontEndSession.OnUi(Sub()
                                 loForm.SaveSettings(loNode)
                                 loForm.Close()
                             End Sub)

        loForm = CType(OpenWindow("frmChart", Sub() loCore.NewChartWindow(loNode, Nothing, "")), frmCore)
        loChart = FrontEndSession.OnUi(Function() FindOfType(Of T4Chart.TradeChart)(loForm))
        Try
            Assert.True(FrontEndSession.WaitFor(Function() loChart.PrimaryMarket IsNot Nothing AndAlso loChart.PrimaryMarket.Description.Contains("U27")),
                        "restored on " & FrontEndSession.OnUi(Function() If(loChart.PrimaryMarket Is Nothing, "nothing", loChart.PrimaryMarket.Description)))
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' A market profile opened on a contract and market loads that market's day (the stand-in's answer
    ''' and its live trades), leaves the loading state and puts the day's trades into today's profile.
    ''' </summary>
    <Fact>
    Public Sub MarketProfile_LoadsTheMarketAndShowsItsProfile()
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        Dim loForm As Form = OpenWindow("frmMarketProfile", Sub() loCore.NewMarketProfileWindow(Nothing, loMarket.Contract, ES))
        Try
            Dim loChart As T4Chart.MarketProfile.ProfileChart = FrontEndSession.OnUi(Function() FindOfType(Of T4Chart.MarketProfile.ProfileChart)(loForm))
            Assert.True(FrontEndSession.WaitFor(Function() loChart.ChartState = T4Chart.ChartState.DisplayingData, 30000), "state: " & loChart.ChartState.ToString)
            Assert.Contains("M27", FrontEndSession.OnUi(Function() loForm.Text))
            ' The day's live trades go into today's profile data (the chart holds it privately; the window paints it).
            Dim loHostData As Object = FrontEndSession.OnUi(Function() loChart.GetType().GetField("mHostData", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(loChart))
            Dim loDays As IEnumerable = FrontEndSession.OnUi(Function() CType(loHostData.GetType().GetField("mTradeDays", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(loHostData), IEnumerable))
            Assert.True(FrontEndSession.WaitFor(Function() loDays.Cast(Of Object).Any(Function(d) d.TradeDate = Date.UtcNow.Date AndAlso d.TPOData.Count > 0), 30000), "today's profile has no trades")
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' The news window subscribes to the stand-in's news and lists its stories, newest first, once the
    ''' snapshot is complete.
    ''' </summary>
    <Fact>
    Public Sub News_ListsTheStoriesNewestFirst()
        Dim loCore As Core = FrontEndSession.Core
        Dim loForm As Form = OpenWindow("frmNews", Sub() loCore.NewNewsWindow(Nothing))
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "pgNews")
        Try
            Assert.True(FrontEndSession.WaitFor(Function() loGrid.Rows.Count >= 2), "stories: " & loGrid.Rows.Count)
            Dim lsTitles As List(Of String) = FrontEndSession.OnUi(Function() loGrid.Rows.VisibleRows.Cast(Of GridRow).Select(Function(r) CStr(r(4))).ToList())
            Assert.Equal(2, lsTitles.Count)
            ' Latest view: the story that arrived last comes first.
            Assert.Equal({"Equity futures steady ahead of payrolls", "Crude inventories fall for a third week"}, lsTitles.ToArray())
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' The indicator calendar subscribes to direct news and lists the stand-in's economic indicators with
    ''' their country and values; its default high-impact view leaves the low-impact one out.
    ''' </summary>
    <Fact>
    Public Sub IndicatorCalendar_ListsTheHighImpactIndicators()
        Dim loCore As Core = FrontEndSession.Core
        Dim loForm As Form = OpenWindow("frmIndicatorCalendar", Sub() loCore.NewNewsIndicatorCalendarWindow(Nothing))
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "pgNews")
        Try
            Assert.True(FrontEndSession.WaitFor(Function() loGrid.Rows.VisibleRows.Count >= 2), "indicators: " & FrontEndSession.OnUi(Function() loGrid.Rows.Count))
            Dim loShown As List(Of DALLEDEX.Messages.MsgNewsIndicatorList.Indicator) = FrontEndSession.OnUi(Function() loGrid.Rows.VisibleRows.Cast(Of GridRow).Select(Function(r) CType(r(1), DALLEDEX.Messages.MsgNewsIndicatorList.Indicator)).ToList())
            Assert.Equal({"Crude Oil Inventories", "Nonfarm Payrolls"}, loShown.Select(Function(i) i.Name).OrderBy(Function(n) n).ToArray())
            Dim loCrude As DALLEDEX.Messages.MsgNewsIndicatorList.Indicator = loShown.Single(Function(i) i.Name = "Crude Oil Inventories")
            Assert.Equal("US", loCrude.Country)
            Assert.Equal(-2.1D, loCrude.Current)
            Assert.Null(loShown.Single(Function(i) i.Name = "Nonfarm Payrolls").Current)
            ' The indicators are grouped under their date's group row.
            Assert.Equal(0, FrontEndSession.OnUi(Function() loGrid.Rows.VisibleRows.Cast(Of GridRow).First().StartsGroup))
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' The spread matrix on CL, fed by the contract's quotes and trades alone, shows its markets in
    ''' the mode the stand-in gives them (Open), not an unknown one.
    ''' </summary>
    <Fact>
    Public Sub SpreadMatrix_ShowsTheQuotedMarketsInTheirMode()
        Dim loCore As Core = FrontEndSession.Core
        Dim loLoader As MarketLoader = FrontEndSession.OnUi(Function() loCore.Host.MarketData.GetMarket("NYMEX", "CL", "XNYMEX CL (Q27)", False))
        Assert.True(FrontEndSession.WaitFor(Function() loLoader.Complete AndAlso loLoader.Market IsNot Nothing), "CL not loaded")
        Dim loForm As Form = OpenWindow("frmSpreadMatrix", Sub() loCore.NewSpreadMatrixWindow(Nothing, loLoader.Market.Contract, Nothing))
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "grdMatrix")
        Try
            Assert.True(FrontEndSession.WaitFor(Function() loGrid.Rows.Count > 2), "no matrix")
            Assert.True(FrontEndSession.WaitFor(Function() loLoader.Market.GetDepth().Mode = MarketMode.Open), "mode " & loLoader.Market.GetDepth().Mode.ToString())
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' Forward curves on CL lists each expiry's quotes in its grid and repaints them as the
    ''' stand-in's books move (each quote cell invalidates itself; no resize or refit needed).
    ''' </summary>
    <Fact>
    Public Sub ForwardCurves_GridRepaintsTheQuotesAsTheBooksMove()
        Dim loCore As Core = FrontEndSession.Core
        Dim loLoader As MarketLoader = FrontEndSession.OnUi(Function() loCore.Host.MarketData.GetMarket("NYMEX", "CL", "XNYMEX CL (N27)", False))
        Assert.True(FrontEndSession.WaitFor(Function() loLoader.Complete AndAlso loLoader.Market IsNot Nothing), "CL not loaded")
        Dim loForm As Form = OpenWindow("frmForwardCurves", Sub() loCore.NewForwardCurvesWindow(Nothing, loLoader.Market.Contract, Nothing))
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "CurveGrid")
        Try
            Assert.True(FrontEndSession.WaitFor(Function() loGrid.Rows.Count > 2), "no quotes")
            Threading.Thread.Sleep(2000)
            Dim liPaints As Integer = 0
            AddHandler loGrid.PostPaint, Sub(s, e) liPaints += 1
            Assert.True(FrontEndSession.WaitFor(Function() liPaints >= 3, 10000), "the grid did not repaint")
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' The main window's DDE server answers the link the program copies for a market (as a
    ''' spreadsheet's DDE formula asks it) with the market's best bid, and its advise loop pushes
    ''' the bid again as the book moves; an account's link gives its balance.
    ''' </summary>
    <Fact>
    Public Sub DDE_MarketLinkGivesTheBestBidAndPushesItAsTheBookMoves()
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        FrontEndSession.OnUi(Sub() loCore.Forms.MainForm.Show())
        Dim lsLink As String = Nothing
        Assert.True(DDE.TryGetMarketLink(loMarket, "BestBidPrice", lsLink))
        Dim loLink As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(lsLink, "^=(\w+)\|'(.+)'!(\w+)$")
        Assert.True(loLink.Success, lsLink)
        Using loClient As New NDde.Client.DdeClient(loLink.Groups(1).Value, loLink.Groups(2).Value)
            loClient.Connect()
            ' As a spreadsheet does: the advise loop first (it makes the market's topic), then the request.
            Dim loPushed As New List(Of String)
            AddHandler loClient.Advise, Sub(sender, e)
                                            SyncLock loPushed
                                                loPushed.Add(e.Text)
                                            End SyncLock
                                        End Sub
            loClient.StartAdvise(loLink.Groups(3).Value, 1, True, 5000)
            Dim lsBid As String = Nothing, lsBook As String = Nothing
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    lsBid = loClient.Request(loLink.Groups(3).Value, 5000)
                                                    Dim loDepth As MarketDepth = loMarket.GetDepth()
                                                    lsBook = If(loDepth Is Nothing OrElse loDepth.Bids.Count = 0, "", loDepth.Bids.GetByIndex(0).Price.Value.ToString())
                                                    Dim ldBid As Decimal
                                                    Return lsBook <> "" AndAlso Decimal.TryParse(lsBid, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, ldBid) AndAlso ldBid = Decimal.Parse(lsBook, Globalization.CultureInfo.InvariantCulture)
                                                End Function), "DDE bid " & lsBid & ", book " & lsBook)
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    SyncLock loPushed
                                                        Return loPushed.Distinct().Count() >= 2
                                                    End SyncLock
                                                End Function), "DDE pushed " & String.Join(",", loPushed))
            ' The session net change is pushed under the item its link names as trades move it.
            Assert.True(DDE.TryGetMarketLink(loMarket, "NetChangeSession", lsLink))
            Dim lsSessionItem As String = lsLink.Substring(lsLink.IndexOf("!"c) + 1)
            Dim liSessionPushes As Integer = 0
            AddHandler loClient.Advise, Sub(sender, e) If e.Item = lsSessionItem Then Threading.Interlocked.Increment(liSessionPushes)
            loClient.StartAdvise(lsSessionItem, 1, True, 5000)
            Assert.True(FrontEndSession.WaitFor(Function() liSessionPushes > 0), "no session net change pushed")
            ' The session settlement's link gives the price as the market shows it.
            Assert.True(DDE.TryGetMarketLink(loMarket, "SessionSettlement", lsLink))
            Assert.Equal(Price.ToDisplay(loMarket, loMarket.GetSettlement().DisplaySessionSettlement), loClient.Request(lsLink.Substring(lsLink.IndexOf("!"c) + 1), 5000))
        End Using
        ' An account's link names the account by its ID in the topic, and reads the same way.
        Dim loAccount As Account = loCore.Host.AccountData.Accounts("00000000-0000-0000-0000-000000001001")
        Assert.True(DDE.TryGetAccountLink(loAccount, "AccountBalance", lsLink))
        loLink = Text.RegularExpressions.Regex.Match(lsLink, "^=(\w+)\|'(.+)'!(\w+)$")
        Using loClient As New NDde.Client.DdeClient(loLink.Groups(1).Value, loLink.Groups(2).Value)
            loClient.Connect()
            loClient.StartAdvise(loLink.Groups(3).Value, 1, True, 5000)
            Assert.Equal(loAccount.Display.Balance().ToString(), loClient.Request(loLink.Groups(3).Value, 5000))
        End Using
    End Sub

End Class
