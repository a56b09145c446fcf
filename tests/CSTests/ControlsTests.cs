/*
 * xUnit tests that show the trading-platform WinForms controls on real forms and check what they
 * paint and report. The first three tests need no server: they read the chart-script syntax mode
 * from embedded resources, exercise the editor-window registry, and click a tab picker through a
 * subclass that exposes its protected mouse handlers. The rest run inside WithHost, which loads
 * the TradingServer assembly found by walking up from the test binaries, starts it, logs a Host in
 * and then runs the test body. LoadMarket and ShowOn then fetch a market and place the control on
 * a form. Quotes arrive asynchronously and the book keeps moving, so the assertions sit inside
 * WaitFor polls that pump the message loop and re-read both the market and the control until they
 * agree.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using DALLEDEX.T4Controls.Chart.Scripting;
using Xunit;
using DALLEDEX;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Controls.ForwardCurves;
using DALLEDEX.T4Controls.ForwardCurves.Chart;
using DALLEDEX.T4Controls.MarketLadder;
using MiniMarketControl = DALLEDEX.T4Controls.MiniMarket.MiniMarket;

public class ControlsTests
{
    [Fact]
    public void ScriptEditorGetsTheChartLanguageModeFromTheEmbeddedResources()
    {
        // The provider must expose exactly one syntax mode. Assert.Single fails if it has none or
        // several.
        var provider = new SyntaxModeProvider();

        var mode = Assert.Single(provider.SyntaxModes);
        Assert.Equal("CSL", mode.Name);
        Assert.Equal(new[] { ".CSL" }, mode.Extensions);

        // MoveToContent skips any XML declaration and whitespace to reach the root element, so its
        // name and attribute can be checked before XmlDocument.Load reads from there.
        using (var reader = provider.GetSyntaxModeFile(mode))
        {
            reader.MoveToContent();
            Assert.Equal("SyntaxDefinition", reader.Name);
            Assert.Equal("CSL", reader.GetAttribute("name"));
            var doc = new XmlDocument();
            doc.Load(reader);
            // Collects the word attribute of every Key element under any KeyWords node, so the
            // checks pass whichever keyword set holds INPUT or AND.
            var keywords = doc.SelectNodes("//KeyWords/Key").Cast<XmlElement>().Select(k => k.GetAttribute("word")).ToList();
            Assert.Contains("INPUT", keywords);
            Assert.Contains("AND", keywords);
        }
    }

    [Fact]
    public void OneScriptEditorPerStudyAndReplacingItClosesTheOldOne()
    {
        // The registry and the window manager are shared singletons, so both studies registered
        // here are deregistered at the end.
        var registry = DALLEDEX.T4Chart.Scripting.ScriptRegistry.Instance;
        var study = registry.CreateScript(DALLEDEX.T4Chart.StudyType.Indicator, "EditorTest", "ET", "editor test", "", DALLEDEX.T4Chart.StudyCategory.CustomIndicator);
        var other = registry.CreateScript(DALLEDEX.T4Chart.StudyType.Indicator, "EditorTest2", "ET2", "editor test", "", DALLEDEX.T4Chart.StudyCategory.CustomIndicator);
        var manager = ScriptEditorWindowManager.Instance;
        using (var first = new Form { ShowInTaskbar = false })
        using (var second = new Form { ShowInTaskbar = false })
        using (var third = new Form { ShowInTaskbar = false })
        {
            // These flags, set from FormClosed, show which forms the manager closed. The third
            // form is checked only through its registration.
            bool firstClosed = false, secondClosed = false;
            first.FormClosed += (s, e) => firstClosed = true;
            second.FormClosed += (s, e) => secondClosed = true;
            first.Show();
            second.Show();
            third.Show();

            // Two studies get separate windows, so the replacement below can be shown to affect
            // only the study it names.
            manager.RegisterEditorWindow(study, first);
            manager.RegisterEditorWindow(other, third);
            Assert.Same(first, manager.GetEditorWindow(study));

            // Registering a second window for the same study closes the first and replaces the
            // entry. The other study's window stays registered.
            manager.RegisterEditorWindow(study, second);
            Assert.True(firstClosed);
            Assert.Same(second, manager.GetEditorWindow(study));
            Assert.Same(third, manager.GetEditorWindow(other));

            // Deregistering removes the entry without closing the window. The second form stays
            // open until the using block disposes it.
            manager.DeRegisterEditorWindow(study);
            Assert.Null(manager.GetEditorWindow(study));
            Assert.False(secondClosed);
            manager.DeRegisterEditorWindow(other);
        }
    }

    /// <summary>
    /// Exposes TabPicker's protected mouse handlers so the test can click without real input.
    /// </summary>
    private class ClickablePicker : DALLEDEX.T4Controls.Controls.TabPicker
    {
        public void Click(int x, int y)
        {
            // Replays what a real left click produces at one point: a move to it, then a press and
            // a release, all with the same arguments.
            var e = new MouseEventArgs(MouseButtons.Left, 1, x, y, 0);
            OnMouseMove(e);
            OnMouseDown(e);
            OnMouseUp(e);
        }
    }

    [Fact]
    public void TabPickerSizesTabsToTheirCaptionsAndReportsTheTabClicked()
    {
        // Docked at the top of a 500-pixel-wide client area, the picker has room for both tabs
        // side by side.
        var picker = new ClickablePicker { Dock = DockStyle.Top };
        using (var form = new Form { ClientSize = new Size(500, 100), ShowInTaskbar = false })
        {
            form.Controls.Add(picker);
            form.Show();
            // Starts from an empty tab list, so the order and widths checked below come only from
            // the two tabs added here.
            picker.ClearTabs();
            // Both tabs start at width 50, so only AutoSizeAllTabs can make their widths differ.
            // The longer caption belongs to the tab with the larger ID.
            var jun = new DALLEDEX.T4Controls.Controls.TabItem("202706", "June 2027 quarterly", null, 50);
            var mar = new DALLEDEX.T4Controls.Controls.TabItem("202703", "Mar 27", null, 50);
            picker.AddTab(jun);
            picker.AddTab(mar);
            picker.AutoSizeAllTabs();

            // Tabs sort by ID and take the width their captions need.
            Assert.Equal(new[] { "202703", "202706" }, picker.Tabs.Select(tab => tab.ID));
            Assert.True(jun.Width > mar.Width);

            DALLEDEX.T4Controls.Controls.TabItem selected = null;
            picker.TabSelected += (s, e) => selected = e.SelectedTab;
            // Forces a paint before the click, so the click lands on the tabs as drawn.
            form.Refresh();
            // Tabs run left to right in ID order, so mar spans x from 0 to mar.Width and this aims
            // at the middle of jun. For example, widths 40 and 120 give x = 40 + 60 = 100, which
            // lies inside jun.
            picker.Click(mar.Width + jun.Width / 2, picker.Height / 2);

            Assert.Same(jun, selected);
            Assert.Same(jun, picker.SelectedTab);
        }
    }

    // The trading-control tests log in to the stand-in trading server (stubs/TradingServer)
    // and show the controls on a form under Xvfb.

    private static object StartStandInServer()
    {
        // Starts at the test assembly's folder and climbs one parent at a time. The loop ends only
        // at a folder that contains stubs/TradingServer.
        string dir = Path.GetDirectoryName(new Uri(typeof(ControlsTests).Assembly.CodeBase).LocalPath);
        while (!Directory.Exists(Path.Combine(dir, "stubs", "TradingServer")))
        {
            dir = Path.GetDirectoryName(dir);
        }
        // Loads the built server executable by reflection, builds ServerData from the XML data
        // file through its static Load(string), and passes that to the Server constructor.
        var asm = System.Reflection.Assembly.LoadFrom(Path.Combine(dir, "stubs", "TradingServer", "bin", "Debug", "TradingServer.exe"));
        var data = asm.GetType("TradingServer.ServerData").GetMethod("Load", new[] { typeof(string) }).Invoke(null, new object[] { Path.Combine(dir, "stubs", "TradingServer", "TradingServerData.xml") });
        // dynamic lets Start and Dispose be called without a compile-time reference to the server
        // assembly.
        dynamic server = Activator.CreateInstance(asm.GetType("TradingServer.Server"), data);
        server.Start(8088, 0);
        return server;
    }

    /// <summary>
    /// Polls check every 20 ms and pumps the WinForms message queue in between, so handlers and
    /// repaints on this thread can run. It returns false once the deadline, 20 seconds by default,
    /// passes without success. check always runs at least once.
    /// </summary>
    private static bool WaitFor(Func<bool> check, int milliseconds = 20000)
    {
        var end = DateTime.UtcNow.AddMilliseconds(milliseconds);
        while (!check())
        {
            if (DateTime.UtcNow > end) return false;
            Application.DoEvents();
            System.Threading.Thread.Sleep(20);
        }
        return true;
    }

    /// <summary>Starts the stand-in server, logs in and runs the body with the host; then closes both.</summary>
    private static void WithHost(Action<Host> body)
    {
        dynamic server = StartStandInServer();
        Host host = null;
        try
        {
            bool loggedIn = false;
            // Each run uses a fresh GUID. The LoginSuccess handler sets a flag that WaitFor polls,
            // and the body runs only after login succeeded.
            host = new Host(APIServerType.Simulator, "ControlsTests", Guid.NewGuid().ToString(), "STANDIN", "trader", "trade123");
            host.LoginSuccess += () => loggedIn = true;
            Assert.True(WaitFor(() => loggedIn), "no login");
            body(host);
        }
        finally
        {
            // The host is disposed before the server. host is still null if its constructor threw,
            // hence the null-conditional call.
            host?.Dispose();
            server.Dispose();
        }
    }

    private static Market LoadMarket(Host host, string marketID)
    {
        // Contract data arrives asynchronously after login, so the test polls for ES before it
        // asks for a market.
        Assert.True(WaitFor(() => host.MarketData.GetContract("CME_Eq", "ES") != null), "contract ES missing");
        // The loader fills in asynchronously. The wait requires both Complete and a non-null
        // Market before the market is returned.
        MarketLoader loader = host.MarketData.GetMarket("CME_Eq", "ES", marketID, false);
        Assert.True(WaitFor(() => loader.Complete && loader.Market != null), "market not loaded");
        return loader.Market;
    }

    private static Form ShowOn(Control control, Size size)
    {
        // The form sits at the screen origin and the control fills its client area, so the control
        // takes the given size. DoEvents lets the first layout and paint happen before the caller
        // reads the control.
        var form = new Form { ClientSize = size, StartPosition = FormStartPosition.Manual, Location = new Point(0, 0) };
        control.Dock = DockStyle.Fill;
        form.Controls.Add(control);
        form.Show();
        Application.DoEvents();
        return form;
    }

    /// <summary>Records the text the ladder paints in each cell, through the ladder's own plug-in hook.</summary>
    private class RecordingController : LadderController
    {
        /// <summary>
        /// Holds the last painted text for each column type and price. Each repaint overwrites it,
        /// so after a Refresh it shows what the latest paint drew.
        /// </summary>
        public readonly Dictionary<Tuple<ColumnType, decimal>, string> Cells = new Dictionary<Tuple<ColumnType, decimal>, string>();

        public RecordingController(LadderDisplay ladder) : base(ladder) { }

        public override string ID => "Recorder";
        public override void OnInitialize() { }
        public override void OnDeInitialize() { }
        public override bool OnWillCustomizeColumn(ColumnType colType, string colID) => true;
        public override bool OnWillCustomizeColumnHeader(ColumnType colType, string colID) => false;

        public override void OnPaintLadderCell(ColumnType colType, string colID, LadderRowData rowDepth, LadderDisplayData display, LadderPaintArgs e)
        {
            // Rows without a price are skipped, because the key needs one.
            if (rowDepth.Price.HasValue)
            {
                Cells[Tuple.Create(colType, rowDepth.Price.Value.DecimalValue)] = e.Text;
            }
        }
    }

    private class ClickableLadder : LadderDisplay
    {
        public void Click(int x, int y)
        {
            // A press and then a release at one point, with no pointer movement.
            OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, x, y, 0));
            OnMouseUp(new MouseEventArgs(MouseButtons.Left, 1, x, y, 0));
        }
    }

    [Fact]
    public void LadderShowsTheDepthAtItsPricesAndAClickOnABidAsksToBuyThere()
    {
        WithHost(host =>
        {
            var market = LoadMarket(host, "XCME_Eq ES (M27)");
            var ladder = new ClickableLadder();
            var recorder = new RecordingController(ladder);
            // The recorder is added before the ladder is shown, so it sees the first paint.
            ladder.AddController(recorder);
            using (var form = ShowOn(ladder, new Size(400, 500)))
            {
                ladder.SetMarket(market);
                // Waits until the book has both a best bid and a best offer, because the reads
                // below take Value of both.
                Assert.True(WaitFor(() => market.GetDepth().DisplayBestBid.Price.HasValue && market.GetDepth().DisplayBestOffer.Price.HasValue), "no depth");
                var depth = market.GetDepth();
                Price bid = depth.DisplayBestBid.Price.Value;
                Price offer = depth.DisplayBestOffer.Price.Value;
                // (the book moves meanwhile: the ladder is read until it shows the market's best bid of that moment)
                Assert.True(WaitFor(() =>
                {
                    depth = market.GetDepth();
                    bid = depth.DisplayBestBid.Price.Value;
                    offer = depth.DisplayBestOffer.Price.Value;
                    // Centering on the current best bid keeps its row on screen. Refresh then
                    // repaints synchronously, so the recorder holds that paint's text when the
                    // lambda returns.
                    ladder.CenterDisplay(bid);
                    form.Refresh();
                    // Succeeds only when the bid cell at the current best bid shows the current
                    // volume. bid, offer and depth keep the values of the successful poll for the
                    // assertions that follow.
                    return recorder.Cells.TryGetValue(Tuple.Create(ColumnType.Bid, bid.DecimalValue), out string bidText) && bidText == depth.DisplayBestBid.Volume.ToString();
                }), "best bid not painted");

                Assert.Equal(depth.DisplayBestBid.Volume.ToString(), recorder.Cells[Tuple.Create(ColumnType.Bid, bid.DecimalValue)]);
                Assert.Equal(Price.ToDisplay(market, bid), recorder.Cells[Tuple.Create(ColumnType.Price, bid.DecimalValue)]);
                // At the best bid's row the offer column is painted empty.
                Assert.Equal("", recorder.Cells[Tuple.Create(ColumnType.Offer, bid.DecimalValue)]);
                // The best offer's row may be off screen, so its text is checked only if it was
                // recorded.
                if (recorder.Cells.TryGetValue(Tuple.Create(ColumnType.Offer, offer.DecimalValue), out string offerText))
                {
                    Assert.Equal(depth.DisplayBestOffer.Volume.ToString(), offerText);
                }

                // Find the bid column and the best bid's row, and click there.
                LadderOrderRequestEventArgs request = null;
                ladder.OrderRequest += (s, e) => request = e;
                Point cell = Point.Empty;
                // Scans the ladder on a grid of 5 pixels across by 3 down, starting below the
                // header, and stops at the first hit in the bid column at the best bid price. y
                // never starts at 0, so a found cell is never (0,0), and IsEmpty reliably means
                // nothing was found.
                for (int x = 0; x < ladder.Width && cell.IsEmpty; x += 5)
                {
                    for (int y = ladder.HeaderHeight + 1; y < ladder.Height && cell.IsEmpty; y += 3)
                    {
                        var hit = ladder.ComputeHitInfo(x, y);
                        if (hit.ColumnType == ColumnType.Bid && hit.HitPrice == bid)
                        {
                            cell = new Point(x, y);
                        }
                    }
                }
                Assert.False(cell.IsEmpty, "best bid cell not found");
                // Clicking the bid side at the best bid should raise OrderRequest as a buy at that
                // price for this market.
                ladder.Click(cell.X, cell.Y);

                Assert.NotNull(request);
                Assert.Equal(BuySell.Buy, request.BuySell);
                Assert.Equal(bid, request.Price);
                Assert.Same(market, request.Market);

                // A click on the price column asks for nothing.
                request = null;
                // Takes the first x on the clicked row whose hit falls in the price column, and
                // clicks at the x that the hit reports.
                var pricehit = Enumerable.Range(0, ladder.Width).Select(x => ladder.ComputeHitInfo(x, cell.Y)).First(h => h.ColumnType == ColumnType.Price);
                ladder.Click(pricehit.Point.X, cell.Y);
                Assert.Null(request);
            }
        });
    }

    [Fact]
    public void MiniMarketShowsBestBidAndOffer()
    {
        WithHost(host =>
        {
            var market = LoadMarket(host, "XCME_Eq ES (M27)");
            var mini = new MiniMarketControl();
            using (var form = ShowOn(mini, new Size(200, 600)))
            {
                mini.AddMarket(market);
                Assert.True(WaitFor(() => market.GetDepth().DisplayBestBid.Price.HasValue && market.GetDepth().DisplayBestOffer.Price.HasValue), "no depth");
                var depth = market.GetDepth();
                var bids = new List<Price>();
                var offers = new List<Price>();
                // (the book moves meanwhile: the control is read until it shows the market's best bid and offer of that moment)
                Assert.True(WaitFor(() =>
                {
                    depth = market.GetDepth();
                    form.Refresh();
                    bids.Clear();
                    offers.Clear();
                    // Scans every row but only every tenth column from x = 60, gathering the bid
                    // and offer prices hit. A price drawn over several pixels is collected several
                    // times.
                    for (int y = 0; y < mini.Height; y++)
                    {
                        for (int x = 60; x < mini.Width; x += 10)
                        {
                            var hit = mini.GetHitInfo(new Point(x, y));
                            if (hit.IsBidPrice) bids.Add(hit.Price);
                            if (hit.IsOfferPRice) offers.Add(hit.Price);
                        }
                    }
                    // Both lists must be non-empty so that Max and Min do not throw. The highest
                    // bid shown must equal the current best bid, and the lowest offer shown the
                    // current best offer.
                    return bids.Count > 0 && offers.Count > 0 &&
                           bids.Max() == depth.DisplayBestBid.Price.Value && offers.Min() == depth.DisplayBestOffer.Price.Value;
                }), "no bid or offer shown");

                Assert.Equal(depth.DisplayBestBid.Price.Value, bids.Max());
                Assert.Equal(depth.DisplayBestOffer.Price.Value, offers.Min());
                // The book shown is not crossed.
                Assert.True(bids.Max() < offers.Min());
            }
        });
    }

    [Fact]
    public void SpreadMatrixLaysOutTheExpiriesAndTheSpreadsBetweenThem()
    {
        WithHost(host =>
        {
            Assert.True(WaitFor(() => host.MarketData.GetContract("NYMEX", "CL") != null), "contract CL missing");
            var contract = host.MarketData.GetContract("NYMEX", "CL");
            var grid = new DALLEDEX.T4Grid.T4Grid();
            // The controller drives the grid and is disposed after the form.
            using (var matrix = new DALLEDEX.T4Controls.SpreadMatrix.SpreadMatrixGridController(grid))
            using (var form = ShowOn(grid, new Size(700, 400)))
            {
                matrix.DisplayContract(contract);
                var cells = new List<DALLEDEX.T4Controls.SpreadMatrix.MatrixHitInfo>();
                // The failure message is evaluated after WaitFor returns, so it lists the markets
                // seen in the last poll.
                Assert.True(WaitFor(() =>
                {
                    form.Refresh();
                    cells.Clear();
                    // Samples the grid every 10 pixels across and 4 down, keeping the hits that
                    // map to a market. The wait ends when exactly three distinct markets appear.
                    for (int y = 0; y < grid.Height; y += 4)
                        for (int x = 0; x < grid.Width; x += 10)
                        {
                            var hit = matrix.GetHitInfo(x, y);
                            if (hit.Market != null) cells.Add(hit);
                        }
                    return cells.Select(h => h.Market.MarketID).Distinct().Count() == 3;
                }), "matrix markets: " + string.Join(", ", cells.Select(h => h.Market.MarketID).Distinct()));
                // One column per expiry, in expiry order; the July-August spread (computed by the
                // stand-in from the two expiries) sits in August's column, level with July's
                // own rows and above August's prices.
                Func<string, List<DALLEDEX.T4Controls.SpreadMatrix.MatrixHitInfo>> at = id => cells.Where(h => h.Market.MarketID == id).ToList();
                var jul = at("XNYMEX CL (N27)");
                var aug = at("XNYMEX CL (Q27)");
                var spread = at("XNYMEX CL (N27-Q27)");
                // Each outright must occupy exactly one column. Assert.Single fails if its hits
                // span several.
                var julColumn = Assert.Single(jul.Select(h => h.Column).Distinct());
                var augColumn = Assert.Single(aug.Select(h => h.Column).Distinct());
                Assert.True(julColumn < augColumn, "July's column " + julColumn + ", August's " + augColumn);
                Assert.Equal(augColumn, Assert.Single(spread.Select(h => h.Column).Distinct()));
                // The spread occupies exactly two rows, and each is also a row of the first
                // expiry.
                Assert.Equal(2, spread.Select(h => h.Row).Distinct().Count());
                Assert.All(spread, h => Assert.Contains(h.Row, jul.Select(j => j.Row)));
                Assert.True(spread.Max(h => h.Row) < aug.Where(h => h.Row > 1).Min(h => h.Row));
                Assert.Equal(StrategyType.CalendarSpread, spread[0].Market.StrategyType);
                // The legs are listed with the nearer expiry first.
                Assert.Equal(new[] { "XNYMEX CL (N27)", "XNYMEX CL (Q27)" }, Enumerable.Range(0, spread[0].Market.Legs.Count).Select(i => spread[0].Market.Legs[i].Market.MarketID));
            }
        });
    }

    [Fact]
    public void ForwardCurveDrawsAPointForEachExpiry()
    {
        WithHost(host =>
        {
            Assert.True(WaitFor(() => host.MarketData.GetContract("CME_Eq", "ES") != null), "contract ES missing");
            var contract = host.MarketData.GetContract("CME_Eq", "ES");
            var chart = new ForwardCurvePriceChart();
            var link = new CurveLink(new ForwardCurvesSettings());
            using (var form = ShowOn(chart, new Size(600, 400)))
            {
                // Shows only the contract's outright markets, linked through a fresh CurveLink
                // with default settings.
                chart.DisplayContract(contract, new[] { StrategyType.Outright }, link, new ForwardCurveContractSettings("ES"));
                // Curve markets load asynchronously. The contract is expected to have two outright
                // expiries.
                Assert.True(WaitFor(() => chart.ChartMarkets.Count == 2), "curve markets not loaded");
                Assert.Equal(new[] { "XCME_Eq ES (M27)", "XCME_Eq ES (U27)" }, chart.ChartMarkets.Select(m => m.MarketID));

                form.Refresh();
                // Each expiry has its own category across the plot, in expiry order.
                var byX = Enumerable.Range(0, chart.Width).Select(x => chart.GetHitInfo(new Point(x, chart.Height / 3)))
                    .Where(h => h.Market != null).Select(h => h.Market.ExpiryDate).Distinct().ToList();
                // byX lists the expiries in the left-to-right order their categories are first
                // met, at a third of the chart's height. It must match ChartMarkets' order.
                Assert.Equal(chart.ChartMarkets.Select(m => m.ExpiryDate), byX);

                // Something other than the plot background is drawn in each category.
                using (var bmp = new Bitmap(chart.Width, chart.Height))
                {
                    // Renders the control into the bitmap so its pixels can be compared with the
                    // plot background from the chart's own settings.
                    chart.DrawToBitmap(bmp, new Rectangle(0, 0, chart.Width, chart.Height));
                    var background = chart.Settings.PlotBackgroundColor.ToArgb();
                    foreach (var expiry in byX)
                    {
                        // xs holds every x whose hit at a third of the height falls in this
                        // expiry's category. Its middle entry is the column that gets scanned.
                        var xs = Enumerable.Range(0, chart.Width).Where(x => chart.GetHitInfo(new Point(x, chart.Height / 3)).Market?.ExpiryDate == expiry).ToList();
                        int mid = xs[xs.Count / 2];
                        // Scans the top 60 percent of that column and counts only pixels that lie
                        // inside the plot area and differ from the plot background.
                        bool drawn = Enumerable.Range(0, (int)(chart.Height * 0.6)).Any(y =>
                            chart.GetHitInfo(new Point(mid, y)).InPlotArea && bmp.GetPixel(mid, y).ToArgb() != background);
                        Assert.True(drawn, "nothing drawn for " + expiry);
                    }
                }
            }
        });
    }

    [Fact]
    public void ContinuationOfALiveContractFindsItsActiveMarket()
    {
        WithHost(host =>
        {
            Assert.True(WaitFor(() => host.MarketData.GetContract("CME_Eq", "ES") != null), "contract ES missing");
            var contract = host.MarketData.GetContract("CME_Eq", "ES");
            // A continuation market built from the contract and default properties, disposed at
            // the end of the using block.
            using (var continuation = new DALLEDEX.T4Controls.Chart.Markets.ContractExpiryMarket(contract, new DALLEDEX.T4Chart.ContinuationChartProperties()))
            {
                bool ready = false;
                // The handler is attached before Initialize, so a MarketReady raised during
                // Initialize is not missed.
                continuation.MarketReady += (s, e) => ready = true;
                continuation.Initialize();
                Assert.True(WaitFor(() => ready), "continuation never ready");
                Assert.True(continuation.IsReady);
            }
        });
    }

    [Fact]
    public void ForwardCurvePriceUnderTheMouseIsThePriceOnTheAxis()
    {
        WithHost(host =>
        {
            Assert.True(WaitFor(() => host.MarketData.GetContract("CME_Eq", "ES") != null), "contract ES missing");
            var chart = new ForwardCurvePriceChart();
            using (var form = ShowOn(chart, new Size(600, 400)))
            {
                chart.DisplayContract(host.MarketData.GetContract("CME_Eq", "ES"), new[] { StrategyType.Outright }, new CurveLink(new ForwardCurvesSettings()), new ForwardCurveContractSettings("ES"));
                Assert.True(WaitFor(() => chart.ChartMarkets.Count == 2), "curve markets not loaded");
                var market = chart.ChartMarkets[0];
                // plotted and prices are declared outside the poll, so the failure message, built
                // after WaitFor returns, can report their last values.
                Price? plotted = null;
                var prices = new List<Price>();
                // The plotted settlement (or last trade) lies between the prices at the top and the bottom of the plot.
                Assert.True(WaitFor(() =>
                {
                    // Uses the settlement if there is one, otherwise the last trade. plotted stays
                    // null while neither is known, which keeps the wait going.
                    plotted = market.GetSettlement().DisplaySettlement ?? market.GetTrade().DisplayLastTradePrice;
                    form.Refresh();
                    // Reads the axis price under each pixel row down the middle of the chart,
                    // dropping rows that have no price.
                    prices = Enumerable.Range(0, chart.Height).Select(y => chart.GetHitInfo(new Point(chart.Width / 2, y)).Price)
                        .Where(p => p.HasValue).Select(p => p.Value).ToList();
                    // At least two prices are required so that Min and Max span a range, and the
                    // plotted price must lie inside it.
                    return plotted.HasValue && prices.Count > 1 && prices.Min() <= plotted.Value && plotted.Value <= prices.Max();
                }), "price " + plotted + " not within " + (prices.Count > 0 ? prices.Min() + ".." + prices.Max() : "no prices"));
                // prices run from top to bottom, so the first comes from the top of the chart and
                // must be higher than the last.
                Assert.True(prices.First() > prices.Last(), "higher on the chart is not a higher price");
            }
        });
    }

    [Fact]
    public void MiniMarketWithoutNetChangeStartsTheHighPriceBelowTheMonthHeader()
    {
        WithHost(host =>
        {
            var market = LoadMarket(host, "XCME_Eq ES (M27)");
            var mini = new MiniMarketControl();
            using (var form = ShowOn(mini, new Size(200, 600)))
            {
                // Net change is switched off before the market is added, so the first layout is
                // already built without it.
                mini.ViewOptions.ShowNetChange = false;
                mini.AddMarket(market);
                var hits = new List<DALLEDEX.T4Controls.MiniMarket.HitInfo>();
                Assert.True(WaitFor(() =>
                {
                    form.Refresh();
                    // Collects hit info down a single column at x = 100, one entry per pixel row.
                    hits = Enumerable.Range(0, mini.Height).Select(y => mini.GetHitInfo(new Point(100, y))).ToList();
                    return hits.Any(h => h.InMarketHeader) && hits.Any(h => h.InHighPriceHeader);
                }), "no month or high price header");
                // No pixel lies in both the market header and the high price header or depth
                // display, so these areas do not overlap.
                Assert.DoesNotContain(hits, h => h.InMarketHeader && (h.InHighPriceHeader || h.InDepthDisplay));
            }
        });
    }
}
