using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.MarketData.Dummy;
using DALLEDEX.T4Chart.Scripting;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Chart.Studies.PivotPointScript;
using Xunit;

/// <summary>
/// 014: bars built from trades, a study's values, the custom-study scripting language and the
/// pivot formulas, and the main chart drawing bars.
/// </summary>
public class ChartTests
{
    static readonly DateTime Day = new DateTime(2026, 3, 2);
    static readonly DateTime T0 = Day.AddHours(9);

    static readonly IMarket Market = new DummyMarket("XCME_ES (H26)", "ES Mar26", new Price(0.25m), 100, 50m);

    /// <summary>
    /// Minute bars whose closes are the given values (open = close - 1, high = close + 1,
    /// low = close - 2).
    /// </summary>
    static BarDataSeries MinuteBars(params double[] closes)
    {
        var args = new DataLoadArgs(new BarInterval(ChartType.Bar, ChartInterval.Minute, 1, 0d));
        var series = new BarDataSeries(Market, args, DataSource.Generated);
        for (int i = 0; i < closes.Length; i++)
        {
            double c = closes[i];
            series.AddDataPoint(new BarDataPointF(T0.AddMinutes(i), T0.AddMinutes(i + 1), c - 1, c + 1, c - 2, c,
                                                  100, 40, 60, 10, 4, 6, Day, null, false));
        }
        return series;
    }

    static double?[] Values(ScriptInterpreter interp, int count)
    {
        var f = interp.Functions.Single();
        return Enumerable.Range(0, count).Select(i => f.GetValue(i)).ToArray();
    }

    [Fact]
    public void ScriptComputesASeriesFromTheBars()
    {
        var bars = MinuteBars(10, 11, 12, 14, 18);
        // the average of this and the previous close, plus an input
        var interp = new ScriptInterpreter(bars,
            "INPUT SHIFTBY = INT(\"Shift\", 100, 0, 1000);\r\n" +
            "AVG2 = (CLOSE + CLOSE[-1]) / 2 + SHIFTBY;\r\n");

        Assert.Empty(interp.ScriptErrors);
        Assert.Equal(new[] { "SHIFTBY" }, interp.GetConfigurableParameters());
        Assert.Equal(new double?[] { null, 110.5, 111.5, 113, 116 }, Values(interp, 5));
    }

    [Fact]
    public void BadScriptsAreReportedWhereTheyGoWrong()
    {
        var bars = MinuteBars(10, 11, 12);

        // a syntax error: the expression ends after the operator
        var script = "A = (CLOSE + ;";
        var interp = new ScriptInterpreter(bars, script);
        var error = interp.ScriptErrors.First();
        Assert.Equal(script.IndexOf(';'), error.StartCharacter);

        // a name defined nowhere, reported at the name
        script = "A = CLOSE + NOSUCHNAME;";
        interp = new ScriptInterpreter(bars, script);
        error = interp.ScriptErrors.Single();
        Assert.Equal("Undefined value identifier.", error.ErrorMessage);
        Assert.Equal(script.IndexOf("NOSUCHNAME"), error.StartCharacter);
        Assert.Equal("NOSUCHNAME".Length, error.Length);

        // a value that refers to itself on the same bar (it is then left undefined too)
        interp = new ScriptInterpreter(bars, "A = A + 1;");
        Assert.Contains(interp.ScriptErrors, e => e.ErrorMessage.StartsWith("Circular referrence") && e.StartCharacter == 4);
    }

    [Fact]
    public void ScriptConditionsFunctionsAndEarlierValuesOfItself()
    {
        var bars = MinuteBars(10, 14, 12, 16);
        var interp = new ScriptInterpreter(bars,
            "// up bars count one, down bars minus one, summed from the start\r\n" +
            "DIR = CLOSE > CLOSE[-1] ? 1 : -1;\r\n" +
            "TOTAL = DIR + (INDEX > 1 ? TOTAL[-1] : 0);\r\n" +
            "PLOT_LINE(TOTAL);\r\n");

        Assert.Empty(interp.ScriptErrors);
        var total = interp.Functions.Single(f => f.ID == "TOTAL");
        Assert.Equal(new double?[] { 1, 0, 1 }, Enumerable.Range(1, 3).Select(i => total.GetValue(i)).ToArray());
        Assert.Equal(new[] { "TOTAL" }, interp.PlotFunctions.Single().Fields);

        // a wave crest takes its oversold level before its overbought one
        var wave = new ScriptInterpreter(bars, "PLOT_WAVECREST(CLOSE, 50, 20, 80);\r\n").PlotFunctions.Single();
        Assert.Equal(new double?[] { 20, 80 }, new[] { "OverSoldLevel", "OverBoughtLevel" }
            .Select(o => ((NumValueRef)wave.GetOption(o)).GetNumValue(0)).ToArray());
    }

    static PPContext Pivot(BarDataSeries daily, int bar, Func<PPContext, double?> pp = null)
    {
        return new PPContext(daily) { CurrentBar = daily[bar], PP = pp };
    }

    [Fact]
    public void PivotFormulasComputeFromTheSourceBar()
    {
        // daily bars: (open, high, low, close) = (c-1, c+1, c-2, c)
        var daily = MinuteBars(100, 110);

        bool error;
        var pp = PivScriptInterp.ParsePPExpression("(H + L + C) / 3", out error);
        Assert.False(error);
        Assert.Equal((111 + 108 + 110) / 3.0, pp(Pivot(daily, 1)).Value, 9);

        // another level and the bar before: PP + RANGE - O[1]
        var r1 = PivScriptInterp.ParsePPExpression("pp + range - o[1]", out error);
        Assert.False(error);
        Assert.Equal((111 + 108 + 110) / 3.0 + 3 - 99, r1(Pivot(daily, 1, pp)).Value, 9);
        // no bar before the first one
        Assert.Null(r1(Pivot(daily, 0, pp)));

        Assert.Null(PivScriptInterp.ParsePPExpression("H + * 2", out error));
        Assert.True(error);

        // a level made of itself
        var self = PivScriptInterp.ParsePPExpression("PP + 1", out error);
        Assert.Throws<PPContext.InfiniteRecursionException>(() => self(Pivot(daily, 1, self)));
    }

    [Fact]
    public void RsiOfKnownCloses()
    {
        // changes +1, +1, -1, +2 with 3 periods: gains/losses 2/3, 1/3 (RSI 66.67), then Wilder
        // smoothing gives 10/9, 2/9 (RSI 83.33)
        var bars = MinuteBars(10, 11, 12, 11, 13);
        var rsi = new BarRSI(bars, 3);
        rsi.ReCompute();

        var values = rsi.Data.Cast<BarRSI.RSIValue>().ToArray();
        Assert.Equal(2, values.Length);
        Assert.Equal(T0.AddMinutes(3), values[0].Time);
        Assert.Equal(200.0 / 3, values[0].RSI, 9);
        Assert.Equal(250.0 / 3, values[1].RSI, 9);
    }

    [Fact]
    public void TradeChartOnAFormDrawsTheBarsOfItsMarket()
    {
        var market = new DummyMarket("XCME_DUMMY", "Dummy Mar26", new Price(1m), 1, 50m);
        using (var form = new Form { Width = 800, Height = 500 })
        {
            var chart = new TradeChart { Dock = DockStyle.Fill };
            form.Controls.Add(chart);
            form.Show();
            chart.BarInterval = new BarInterval(ChartType.Bar, ChartInterval.Minute, 30, 0d);
            chart.LoadChart(market);

            // the dummy market answers the history requests (today first, then the days before) on
            // pool threads; the chart takes the data on its UI timer: the bars are read once their
            // count has stood still for a second
            var until = DateTime.Now.AddSeconds(20);
            int seen = -1;
            var since = DateTime.Now;
            while (DateTime.Now < until)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
                int count = chart.PrimaryBars.BarData == null ? 0 : chart.PrimaryBars.BarData.Count;
                if (count != seen) { seen = count; since = DateTime.Now; }
                else if (count >= 10 && DateTime.Now - since > TimeSpan.FromSeconds(1)) break;
            }
            var bars = chart.PrimaryBars.BarData;
            Assert.True(bars.Count >= 10, "bars loaded: " + bars.Count);

            using (var image = chart.GetImage())
            {
                // the last bar's column is drawn between its high and low
                var bar = bars.GetLastBar();
                var scale = chart.PrimaryBars.Panel.ValueScale;
                int x = (int)Math.Round(chart.GetTimeScale().GetTimePosition(bar.Time));
                int top = (int)scale.ValuePosition(bar.High), bottom = (int)scale.ValuePosition(bar.Low);
                Assert.InRange(x, 0, image.Width - 1);
                Assert.True(top < bottom);
                // (the bar's line may stand a pixel or two beside the time's position)
                Color background = image.GetPixel(x, top - 3);
                int drawn = 0;
                for (int y = top; y <= bottom; y++)
                    if (Enumerable.Range(x - 3, 7).Any(px => px >= 0 && px < image.Width && image.GetPixel(px, y) != background))
                        drawn++;
                Assert.True(drawn >= (bottom - top) / 2, string.Format("{0} of {1} pixels drawn", drawn, bottom - top + 1));
            }
            // times before the first bar lie left of it (a chart of few bars labels the times before them)
            var timescale = chart.GetTimeScale();
            var first = bars.GetFirstBar().Time;
            Assert.True(timescale.GetTimePosition(first.AddDays(-30)) < timescale.GetTimePosition(first));
            // the bars' own properties (the chart window's Properties grid) change the interval and the type
            chart.PrimaryBars.BarInterval = new BarInterval(ChartType.Bar, ChartInterval.Minute, 5, 0d);
            Assert.Equal(new BarInterval(ChartType.Bar, ChartInterval.Minute, 5, 0d), chart.BarInterval);
            chart.PrimaryBars.BarType = BarChartType.Renko;
            Assert.Equal(ChartInterval.Renko, chart.BarInterval.Interval);
            chart.PrimaryBars.BarType = BarChartType.CandleStick;
            chart.PrimaryBars.BarType = BarChartType.HeikenAshi;
            Assert.Equal(ChartType.HeikenAshi, chart.DataLoadArgs.ChartType);
            until = DateTime.Now.AddSeconds(10);
            while (DateTime.Now < until && (chart.PrimaryBars.BarData == null || chart.PrimaryBars.BarData.Count == 0))
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
            }
            Assert.Equal(ChartType.HeikenAshi, chart.PrimaryBars.BarData.Args.ChartType);
            Assert.True(chart.PrimaryBars.BarData.Count > 0);
            form.Close();
        }
    }

    /// <summary>
    /// A series of the given chart type and interval, fed with trades (time offset in seconds,
    /// price, volume).
    /// </summary>
    static BarDataSeries FromTrades(ChartType type, ChartInterval interval, int period, params (int sec, decimal price, int vol)[] trades)
    {
        var args = new DataLoadArgs(type, new BarInterval(type, interval, period, 0d), BarRange.Dynamic, false,
                                    SessionTimeRange.Empty, false, false, null);
        var series = new BarDataSeries(Market, args, DataSource.Generated);
        foreach (var t in trades)
            series.AddLiveTick(new TickDataPoint(T0.AddSeconds(t.sec), new Price(t.price), t.vol, TradeSide.Offer, Day, null, true));
        return series;
    }

    static double[] Ohlc(IBarDataPoint b)
    {
        return new[] { b.Open, b.High, b.Low, b.Close };
    }

    [Fact]
    public void TimeBarsFromTrades()
    {
        var series = FromTrades(ChartType.Bar, ChartInterval.Minute, 1,
            (10, 100m, 1), (30, 102m, 2), (50, 99.75m, 3), (65, 101m, 4), (170, 103m, 5));

        Assert.Equal(3, series.Count);
        Assert.Equal(new[] { T0, T0.AddMinutes(1), T0.AddMinutes(2) }, series.Cast<IBarDataPoint>().Select(b => b.Time).ToArray());
        Assert.Equal(new[] { 100, 102, 99.75, 99.75 }, Ohlc(series[0]));
        Assert.Equal(6, series[0].Volume);
        Assert.Equal(new[] { 101.0, 101, 101, 101 }, Ohlc(series[1]));
        Assert.Equal(5, series[2].Volume);
    }

    [Fact]
    public void VolumeBarsSplitATradeThatOverfillsABar()
    {
        // bars of 10 contracts: the trade of 8 at 102 fills the first bar with 6 and opens the
        // second with 2
        var series = FromTrades(ChartType.Bar, ChartInterval.Volume, 10,
            (1, 100m, 4), (2, 102m, 8), (3, 101m, 3));

        Assert.Equal(2, series.Count);
        Assert.Equal(10, series[0].Volume);
        Assert.Equal(new[] { 100.0, 102, 100, 102 }, Ohlc(series[0]));
        Assert.Equal(5, series[1].Volume);
        Assert.Equal(new[] { 102.0, 102, 101, 101 }, Ohlc(series[1]));
    }

    [Fact]
    public void RenkoBricksFormOnceThePriceMovesAWholeBrick()
    {
        // bricks of 4 ticks of 0.25: the first trade sets the level, half a brick does nothing,
        // a move of 2.25 lays two rising bricks
        var series = FromTrades(ChartType.Renko, ChartInterval.Renko, 4,
            (1, 100m, 1), (2, 100.5m, 1), (3, 102.25m, 1));

        Assert.Equal(2, series.Count);
        Assert.Equal(new[] { 100.0, 101, 100, 101 }, Ohlc(series[0]));
        Assert.Equal(new[] { 101.0, 102, 101, 102 }, Ohlc(series[1]));
    }

    [Fact]
    public void PointAndFigureColumnsRiseAndReverseByWholeBoxes()
    {
        // boxes of 4 ticks of 0.25 (1.0), one-box reversal: the first trade fixes the grid at
        // 100, 102.4 opens a rising column to 102, 103.6 extends it to 103, 101.9 reverses into
        // a falling column from 102, and 99.5 extends that one down to 100
        var series = FromTrades(ChartType.PointAndFigure, ChartInterval.Tick, 4,
            (1, 100.3m, 1), (2, 102.4m, 1), (3, 103.6m, 1), (4, 101.9m, 1), (5, 99.5m, 1));

        Assert.Equal(2, series.Count);
        var rising = (IPointAndFigureDataPoint)series[0];
        var falling = (IPointAndFigureDataPoint)series[1];
        Assert.Equal(PointAndFigureDataPoint.BoxDirection.Rising, rising.Direction);
        Assert.Equal(100, series[0].Low, 9);
        Assert.Equal(103, series[0].High, 9);
        Assert.Equal(PointAndFigureDataPoint.BoxDirection.Falling, falling.Direction);
        Assert.Equal(102, series[1].High, 9);
        Assert.Equal(100, series[1].Low, 9);
        Assert.True(series[1].Time > series[0].Time);
    }

    [Fact]
    public void TickBarsHoldAFixedNumberOfTrades()
    {
        // bars of 3 trades: 7 trades make two whole bars and one begun
        var series = FromTrades(ChartType.Bar, ChartInterval.Tick, 3,
            (1, 100m, 1), (2, 101m, 2), (3, 99m, 1), (4, 98m, 1), (5, 98.5m, 3), (6, 97m, 1), (7, 96m, 5));

        Assert.Equal(3, series.Count);
        Assert.Equal(new[] { 100.0, 101, 99, 99 }, Ohlc(series[0]));
        Assert.Equal(new[] { 98.0, 98.5, 97, 97 }, Ohlc(series[1]));
        Assert.Equal(new[] { 96.0, 96, 96, 96 }, Ohlc(series[2]));
        Assert.Equal(new[] { 4, 5, 5 }, series.Cast<IBarDataPoint>().Select(b => b.Volume).ToArray());
    }

    [Fact]
    public void HeikinAshiBarsAverageThePlainBars()
    {
        // plain minute bars (100, 102, 99, 101) and (101, 104, 101, 103)
        var series = FromTrades(ChartType.HeikenAshi, ChartInterval.Minute, 1,
            (1, 100m, 1), (2, 102m, 1), (3, 99m, 1), (4, 101m, 1),
            (61, 101m, 1), (62, 104m, 1), (63, 103m, 1));

        Assert.Equal(2, series.Count);
        // close = (O + H + L + C) / 4; the first open is (O + C) / 2, later ones the average of
        // the previous bar's open and close
        double c0 = (100 + 102 + 99 + 101) / 4.0, o0 = (100 + 101) / 2.0;
        Assert.Equal(c0, series[0].Close, 9);
        Assert.Equal(o0, series[0].Open, 9);
        Assert.Equal((101 + 104 + 101 + 103) / 4.0, series[1].Close, 9);
        Assert.Equal((o0 + c0) / 2, series[1].Open, 9);
        Assert.Equal(104, series[1].High, 9);
    }

    [Fact]
    public void PluginStudyIsLoadedFromThePluginFolderAndDrawnByTheChart()
    {
        // the chart's plug-in folder: a subfolder of Plugins under the data path (none is set
        // here, so under the current directory, a scratch one) holding the plug-in's assembly
        string cwd = Environment.CurrentDirectory;
        string root = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ChartTests-" + Guid.NewGuid().ToString("N"));
        string folder = System.IO.Path.Combine(root, "Plugins", "AverageRange");
        System.IO.Directory.CreateDirectory(folder);
        string dll = typeof(PluginTests).Assembly.Location;
        System.IO.File.Copy(dll, System.IO.Path.Combine(folder, System.IO.Path.GetFileName(dll)), true);
        try
        {
            Environment.CurrentDirectory = root;
            DALLEDEX.T4Chart.Studies.Plugin.PluginStudyLoader.Initialize();
        }
        finally
        {
            Environment.CurrentDirectory = cwd;
        }
        var def = DALLEDEX.T4Chart.Studies.Plugin.PluginStudyLoader.PluginStudies.Single(d => d.StudyName == "Average Range");

        var market = new DummyMarket("XCME_DUMMY2", "Dummy Jun26", new Price(1m), 1, 50m);
        using (var form = new Form { Width = 800, Height = 600 })
        {
            var chart = new TradeChart { Dock = DockStyle.Fill };
            form.Controls.Add(chart);
            form.Show();
            chart.BarInterval = new BarInterval(ChartType.Bar, ChartInterval.Minute, 30, 0d);
            chart.LoadChart(market);

            // a volatility study is an indicator: it gets a panel of its own
            var panel = chart.CreatePanel();
            var study = DALLEDEX.T4Chart.Studies.Plugin.PluginStudyLoader.CreateStudy(def, panel, chart.BarInterval, chart.PrimaryBars.Market);
            Assert.NotNull(study);
            chart.AddStudy(study);

            var until = DateTime.Now.AddSeconds(20);
            var data = ((DALLEDEX.T4Chart.DataProvider.IDataProvider)study).Data;
            while (DateTime.Now < until && data.Count < 10)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
                data = ((DALLEDEX.T4Chart.DataProvider.IDataProvider)study).Data;
            }
            var bars = chart.PrimaryBars.BarData;
            // the plug-in's average range of three bars, from the third bar on
            Assert.Equal(bars.Count - 2, data.Count);
            var last = Enumerable.Range(bars.Count - 3, 3).Select(i => bars[i].High - bars[i].Low).Average();
            Assert.Equal(last, ((PluginTests.RangePoint)((DALLEDEX.T4Chart.Studies.Plugin.PluginDataPoint)data[data.Count - 1]).DataPoint).Range, 9);

            // the study's panel is drawn below the bars
            using (var image = chart.GetImage())
            {
                var rect = panel.PlotRectangle;
                Assert.True(rect.Top > image.Height / 2);
                var colors = new HashSet<int>();
                for (int x = (int)rect.Left + 2; x < rect.Right - 2; x += 2)
                    for (int y = (int)rect.Top + 2; y < rect.Bottom - 2; y += 2)
                        colors.Add(image.GetPixel(x, y).ToArgb());
                Assert.True(colors.Count > 1, "the study panel's plot is blank");
            }
            form.Close();
        }
        System.IO.Directory.Delete(root, true);
    }

    [Fact]
    public void ComparativeChartPlacesItsMarketsAlongTheCategoryAxis()
    {
        var markets = new List<IMarket>
        {
            new DummyMarket("XCME_A", "Alpha", new Price(1m), 1, 50m),
            new DummyMarket("XCME_B", "Beta", new Price(1m), 1, 50m),
            new DummyMarket("XCME_C", "Gamma", new Price(1m), 1, 50m),
        };
        using (var form = new Form { Width = 800, Height = 500 })
        {
            var chart = new DALLEDEX.T4Chart.ComparativeChart.ComparativeChart { Dock = DockStyle.Fill };
            form.Controls.Add(chart);
            form.Show();
            chart.SetMarkets(markets);
            Assert.Equal(markets.Select(m => m.MarketID), chart.GetMarkets().Select(m => m.MarketID));

            // walking left to right along each row, the markets under the points come in the
            // order they were given; the category strip lies somewhere below the panels
            List<string> found = null;
            var until = DateTime.Now.AddSeconds(10);
            while (DateTime.Now < until)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
                found = null;
                for (int y = chart.Height - 1; y > chart.Height / 2 && found == null; y--)
                {
                    var row = new List<string>();
                    for (int x = 0; x < chart.Width; x++)
                    {
                        var m = chart.GetMarketAtPoint(new Point(x, y));
                        if (m != null && (row.Count == 0 || row[row.Count - 1] != m.MarketID))
                            row.Add(m.MarketID);
                    }
                    if (row.Count == markets.Count)
                        found = row;
                }
                if (found != null)
                    break;
            }
            Assert.NotNull(found);
            Assert.Equal(markets.Select(m => m.MarketID), found);
            Assert.Null(chart.GetMarketAtPoint(new Point(-5, -5)));
            form.Close();
        }
    }

    [Fact]
    public void MarketProfileChartComputesAndDrawsTheProfilesOfItsMarket()
    {
        var market = new DummyMarket("XCME_PROFILE", "Profile Mar26", new Price(1m), 1, 50m);

        // the volatility is the mean height of the letters: A spans 100 to 102, B only 100
        var session = new SessionTimeRange(new SessionTime(9, 0), new SessionTime(16, 0));
        var data = new DALLEDEX.T4Chart.MarketProfile.ProfileData(new DALLEDEX.T4Chart.MarketProfile.TPOInterval(30),
            new DALLEDEX.T4Chart.MarketProfile.ProfileSession(Day, session), market, 1);
        foreach (var (minutes, price) in new[] { (0, 100m), (5, 102m), (30, 100m) })
            data.AddTPO(new DALLEDEX.T4Chart.MarketProfile.TPO(Day, T0.AddMinutes(minutes), new Price(price), 1, 0, 0, false, false));
        data.ComputeProfile(new DALLEDEX.T4Chart.MarketProfile.ProfileProperties());
        Assert.Equal(2, data.Letters.Count());
        Assert.Equal(1m, data.VLT.DecimalValue);
        using (var form = new Form { Width = 800, Height = 600 })
        {
            var chart = new DALLEDEX.T4Chart.MarketProfile.ProfileChart { Dock = DockStyle.Fill };
            form.Controls.Add(chart);
            form.Show();
            var states = new List<ChartState>();
            chart.ChartStateChanged += (s, e) => states.Add(chart.ChartState);
            chart.LoadMarket(market);
            Assert.Equal(ChartState.LoadingData, states.First());

            // the profile data are computed (with the high-resolution timer, which must work
            // without kernel32) once the dummy market's days arrive
            var until = DateTime.Now.AddSeconds(20);
            while (DateTime.Now < until && chart.ChartState != ChartState.DisplayingData)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
            }
            Assert.Equal(ChartState.DisplayingData, chart.ChartState);
            Assert.Contains(ChartState.DisplayingData, states);
            for (int i = 0; i < 20; i++)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
            }

            using (var image = new Bitmap(chart.Width, chart.Height))
            {
                chart.DrawToBitmap(image, new Rectangle(0, 0, chart.Width, chart.Height));
                // inside the plot, away from its frame and the scales, an empty profile chart has
                // only its light grid lines and price bands; the profiles bring their columns and
                // the dark text of their info boxes
                int dark = 0;
                for (int x = 60; x < image.Width - 60; x++)
                    for (int y = 15; y < image.Height - 40; y++)
                    {
                        var c = image.GetPixel(x, y);
                        if (c.R + c.G + c.B < 200)
                            dark++;
                    }
                Assert.True(dark > 200, "dark pixels in the plot: " + dark);
            }
            form.Close();
        }
    }

    [Fact]
    public void TradeChartToolbarCommandsHideTheScalesAndDescribeTheInterval()
    {
        var market = new DummyMarket("XCME_DUMMY3", "Dummy Sep26", new Price(1m), 1, 50m);
        using (var form = new Form { Width = 800, Height = 500 })
        {
            var chart = new TradeChart { Dock = DockStyle.Fill };
            form.Controls.Add(chart);
            form.Show();
            chart.BarInterval = new BarInterval(ChartType.Bar, ChartInterval.Minute, 30, 0d);
            chart.LoadChart(market);
            Assert.Same(market, chart.ActiveMarket);
            Assert.Equal(new[] { (IMarket)market }, chart.Markets);
            Assert.StartsWith("30 Minute", chart.ChartIntervalDescription);

            var until = DateTime.Now.AddSeconds(20);
            while (DateTime.Now < until && (chart.PrimaryBars.BarData == null || chart.PrimaryBars.BarData.Count < 10))
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
            }
            var panel = chart.PrimaryBars.Panel;
            chart.GetImage().Dispose();
            var withScales = panel.PlotRectangle;

            // without scales the plot takes the room of the price scale and the time scale
            chart.ToggleAllScales();
            chart.GetImage().Dispose();
            var without = panel.PlotRectangle;
            Assert.True(without.Width > withScales.Width, without + " vs " + withScales);
            Assert.True(without.Height > withScales.Height, without + " vs " + withScales);

            chart.ToggleAllScales();
            chart.GetImage().Dispose();
            Assert.Equal(withScales, panel.PlotRectangle);

            // the price scale alone
            chart.TogglePriceValueScales();
            chart.GetImage().Dispose();
            Assert.True(panel.PlotRectangle.Width > withScales.Width);
            Assert.Equal(withScales.Height, panel.PlotRectangle.Height);

            // the crosshairs are the chart's saved setting
            bool crosshairs = chart.ChartProperties.DrawCrosshairs;
            chart.ToggleCrosshairs();
            Assert.NotEqual(crosshairs, chart.ChartProperties.DrawCrosshairs);
            Assert.Equal(chart.ChartProperties.DrawCrosshairs, chart.DrawCrosshairs);

            bool trading = chart.TradingEnabled;
            chart.ToggleTrading();
            Assert.NotEqual(trading, chart.TradingEnabled);
            form.Close();
        }
    }

    [Fact]
    public void TradeChartSavesItsStudiesDrawingsAndSettingsAndPutsThemBack()
    {
        var market = new DummyMarket("XCME_DUMMY4", "Dummy Dec26", new Price(1m), 1, 50m);
        var doc = new System.Xml.XmlDocument();
        var root = doc.AppendChild(doc.CreateElement("Chart"));
        using (var form = new Form { Width = 800, Height = 500 })
        {
            var chart = new TradeChart { Dock = DockStyle.Fill };
            form.Controls.Add(chart);
            form.Show();
            chart.BarInterval = new BarInterval(ChartType.Bar, ChartInterval.Minute, 15, 0d);
            chart.LoadChart(market);

            // an overlay stays in the main panel, an indicator gets a panel of its own
            var ema = chart.AddStudy("EMA");
            var rsi = chart.AddStudy("RSI");
            Assert.NotNull(ema);
            Assert.NotNull(rsi);
            Assert.Null(chart.AddStudy("NO SUCH STUDY"));
            Assert.Same(chart.PrimaryBars.Panel, ema.Study.Panel);
            Assert.NotSame(chart.PrimaryBars.Panel, rsi.Study.Panel);
            ((EMAStudy)ema.Study).Periods = 21;
            chart.ChartProperties.DrawCrosshairs = false;

            // a line drawn on the bars, in another colour than its default
            var line = (DALLEDEX.T4Chart.UserObjects.Line)DALLEDEX.T4Chart.UserObjects.UserObject.CreateUserObject(
                ChartTool.Line, chart.PrimaryBars.Panel, StudyMarket.Primary,
                new[] { new AnchorPoint(T0, 0f, 100.5), new AnchorPoint(T0.AddHours(2), 0.25f, 112.25) }, false);
            line.LineColor = Color.Magenta;
            chart.PrimaryBars.Panel.AddUserObject(line);
            chart.TogglePriceValueScales();
            Assert.False(chart.PrimaryBars.Panel.DisplayValueScale);

            chart.SaveSettings(root);
            form.Close();
        }

        using (var form = new Form { Width = 800, Height = 500 })
        {
            // settings read before the market: the studies wait for its bars
            var chart = new TradeChart { Dock = DockStyle.Fill };
            form.Controls.Add(chart);
            form.Show();
            chart.LoadSettings(root);
            Assert.Equal(new BarInterval(ChartType.Bar, ChartInterval.Minute, 15, 0d), chart.BarInterval);
            chart.LoadChart(market);

            var studies = chart.ChartStudies.Where(st => st != chart.PrimaryBars).ToList();
            Assert.Equal(2, studies.Count);
            var ema = studies.OfType<EMAStudy>().Single();
            var rsi = studies.OfType<RSIStudy>().Single();
            Assert.Equal(21, ema.Periods);
            Assert.Same(chart.PrimaryBars.Panel, ema.Panel);
            Assert.NotSame(chart.PrimaryBars.Panel, rsi.Panel);
            Assert.False(chart.ChartProperties.DrawCrosshairs);
            Assert.False(chart.PrimaryBars.Panel.DisplayValueScale);
            Assert.False(rsi.Panel.DisplayValueScale);

            var restored = (DALLEDEX.T4Chart.UserObjects.Line)chart.PrimaryBars.Panel.GetUserObjects().Single();
            Assert.Equal(Color.Magenta.ToArgb(), restored.LineColor.ToArgb());
            Assert.Equal(new[] { T0, T0.AddHours(2) }, restored.Points.Select(pt => pt.Time).ToArray());
            Assert.Equal(new[] { 0f, 0.25f }, restored.Points.Select(pt => pt.Offset).ToArray());
            Assert.Equal(new[] { 100.5, 112.25 }, restored.Points.Select(pt => pt.Value).ToArray());
            form.Close();
        }
    }

    [Fact]
    public void IntervalEditorTakesATypedPeriodAndAPickedUnit()
    {
        using (var form = new Form())
        {
            var editor = new DALLEDEX.T4Chart.Configuration.GridEditors.IntervalEditor();
            var events = (DALLEDEX.T4Grid.UserEdit.IGridEditorEvents)editor;
            form.Controls.Add(editor.Control);
            form.Show();
            editor.SetEditorValue(new BarInterval(ChartType.HeikenAshi, ChartInterval.Minute, 1, 0d));
            var period = editor.Control.Controls.OfType<NumericUpDown>().Single();
            var units = editor.Control.Controls.OfType<ComboBox>().Single();

            // the grid focuses the editor's control and ends the edit when that control loses the
            // focus: the period takes it, and moving on to the unit list keeps the edit going
            editor.Control.Focus();
            bool lost = false, committed = false;
            editor.Control.LostFocus += (s, e) => lost = true;
            events.CommitEditor += (s, e) => committed = true;
            Assert.True(period.ContainsFocus);
            units.Focus();
            Assert.False(lost);

            // a period typed and Enter commit the edit
            period.Focus();
            period.Text = "5";
            var keyDown = typeof(Control).GetMethod("OnKeyDown", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
            keyDown.Invoke(period, new object[] { new KeyEventArgs(Keys.Enter) });
            Assert.True(committed);
            Assert.Equal(new BarInterval(ChartType.Bar, ChartInterval.Minute, 5, 0d), editor.GetEditorValue());

            // a unit picked from the list commits the edit too, and the chart type stays
            committed = false;
            units.SelectedItem = ChartInterval.Second;
            typeof(ComboBox).GetMethod("OnSelectionChangeCommitted", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                .Invoke(units, new object[] { EventArgs.Empty });
            Assert.True(committed);
            var value = (BarInterval)editor.GetEditorValue();
            Assert.Equal(new BarInterval(ChartType.Bar, ChartInterval.Second, 5, 0d), value);
            Assert.Equal(ChartType.HeikenAshi, value.ChartType);

            // the next openings take each typed period too (under Mono every second one kept the
            // period before it); a typed 0 gives the least period, 1
            foreach (var typed in new[] { 7, 4, 0 })
            {
                editor.SetEditorValue(value);
                period.Text = typed.ToString();
                keyDown.Invoke(period, new object[] { new KeyEventArgs(Keys.Enter) });
                value = (BarInterval)editor.GetEditorValue();
                Assert.Equal(Math.Max(1, typed), value.Period);
            }
            form.Close();
        }
    }

    [Fact]
    public void PriorityLockIsTakenAndReleasedByManyThreadsInTurn()
    {
        // the chart data loader's UI and receive threads share this lock: a waiter woken by an
        // Unlock before it waited hung every later Lock (here within 75,000 of the 400,000 turns,
        // ten runs of ten; four threads keep the queue short, so a waiter just queued is often the
        // next one woken). The whole takes seconds, loaded or not; the bound is far beyond that.
        var sync = new PriorityLock();
        int inside = 0, overlaps = 0;
        var workers = Enumerable.Range(0, 4).Select(n => new System.Threading.Thread(() =>
        {
            var random = new Random(n);
            for (int i = 0; i < 100000; i++)
            {
                sync.Lock(random.Next(3));
                if (System.Threading.Interlocked.Increment(ref inside) != 1) System.Threading.Interlocked.Increment(ref overlaps);
                System.Threading.Interlocked.Decrement(ref inside);
                sync.Unlock();
            }
        }) { IsBackground = true }).ToList();
        workers.ForEach(t => t.Start());
        var deadline = DateTime.UtcNow.AddSeconds(120);
        Assert.True(workers.All(t => t.Join(TimeSpan.FromTicks(Math.Max(0, (deadline - DateTime.UtcNow).Ticks)))), "threads still waiting for the lock");
        Assert.Equal(0, overlaps);
    }

    [Fact]
    public void StudyComputationsOfKnownBars()
    {
        // bars (open, high, low, close) = (c-1, c+1, c-2, c); two-bar windows of daily bars,
        // annualized by sqrt(252)
        var bars = MinuteBars(100, 102, 101);
        var daily = new DataLoadArgs(new BarInterval(ChartType.Bar, ChartInterval.Day, 1, 0d));
        Func<HV.HVMethod, double> hv = method =>
        {
            var estimator = new HV(bars, method, MAPriceType.Closing, 2, daily);
            estimator.ReCompute();
            return estimator.Data.Cast<HV.HVValue>().Single().HV;
        };
        Func<int, double> gk = i =>
        {
            var b = bars[i]; double pc = bars[i - 1].Close;
            double u = Math.Log(b.High / b.Low), d = Math.Log(b.Close / pc), h = Math.Log(b.High / pc), l = Math.Log(b.Low / pc);
            return 0.511 * u * u - 0.019 * (d * (h + l) - 2 * h * l) - 0.383 * d * d;
        };
        Func<int, double> yz = i =>
        {
            var b = bars[i];
            double o = Math.Log(b.Open / bars[i - 1].Close), u = Math.Log(b.High / b.Low), d = Math.Log(b.Close / b.Open);
            return o * o + 0.5 * u * u - (2 * Math.Log(2) - 1) * d * d;
        };
        Assert.Equal(Math.Sqrt((gk(1) + gk(2)) / 2 * 252), hv(HV.HVMethod.GarmanKlass), 9);
        Assert.Equal(Math.Sqrt((yz(1) + yz(2)) / 2 * 252), hv(HV.HVMethod.GarmanKlassYangZhang), 9);

        // falling closes 20, 18, 17, 14 with 2 periods: seeded at 19, then each window moves one
        // way only (efficiency 1), so the fast constant 2/3, squared, moves 4/9 of the way to the close
        var ama = new BarMovingAverage(MinuteBars(20, 18, 17, 14), MAType.Adaptive, MAPriceType.Closing, 2);
        ama.SetExConfig("FastSCPeriods", 2);
        ama.SetExConfig("SlowSCPeriods", 30);
        ama.ReCompute();
        double a2 = 19 + 4.0 / 9 * (17 - 19), a3 = a2 + 4.0 / 9 * (14 - a2);
        Assert.Equal(new[] { 19, a2, a3 }.Select(v => Math.Round(v, 9)),
                     ama.Data.Cast<BarMovingAverage.MAValue>().Select(v => Math.Round(v.MA, 9)));

        // Hull average of 7 periods: the weighted average over round(sqrt 7) = 3 bars of twice the
        // weighted average over half the period, truncated to 3 bars, less the one over 7 bars
        double[] c = { 1, 2, 4, 7, 11, 16, 22, 29, 37, 46 };
        Func<int, int, double> wma = (n, i) => Enumerable.Range(0, n).Sum(k => (n - k) * c[i - k]) / (n * (n + 1) / 2.0);
        var hma = new BarMovingAverage(MinuteBars(c), MAType.HMA, MAPriceType.Closing, 7);
        hma.ReCompute();
        Assert.Equal(Enumerable.Range(0, 3).Sum(k => (3 - k) * (2 * wma(3, 9 - k) - wma(7, 9 - k))) / 6,
                     ((BarMovingAverage.MAValue)hma.Data.GetLastItem()).MA, 9);

        // ADX (14, 14) of 30 flat bars, then 2 rising ones: no directional movement counts as a
        // DX of 0, and each rising bar, with only upward movement, as 100
        var adx = new ADXStudy(MinuteBars(Enumerable.Repeat(100.0, 30).Concat(new[] { 101.0, 102 }).ToArray()));
        adx.RecomputeStudy();
        double x30 = 100.0 / 14, x31 = (x30 * 13 + 100) / 14;
        Assert.Equal(new[] { 0, 0, 0, x30, x31 }.Select(v => Math.Round(v, 9)),
                     adx.DataSeries.Cast<ADXStudy.ADXValue>().Select(v => Math.Round(v.ADX, 9)));

        // VWAP's deviation: the root mean square distance from the session's VWAP, also when an
        // update resumes at the first bar of the next session (closes 10 and 12 there: 11, sqrt(1/2))
        var sessions = MinuteBars(20, 30);
        Action<int, double> add = (i, close) => sessions.AddDataPoint(new BarDataPointF(T0.AddMinutes(i), T0.AddMinutes(i + 1),
            close - 1, close + 1, close - 2, close, 100, 40, 60, 10, 4, 6, Day.AddDays(1), null, false));
        add(2, 10);
        var vwap = new BarVWAP(sessions, MAPriceType.Closing);
        vwap.ReCompute();
        add(3, 12);
        vwap.Update();
        var last = vwap.Data.Cast<BarVWAP.VWAPValue>().Last();
        Assert.Equal(11, last.VWAP, 9);
        Assert.Equal(Math.Sqrt(0.5), last.StdDev, 9);
    }

    [Fact]
    public void ChaikinMoneyFlowOfTheChartsBars()
    {
        var market = new DummyMarket("XCME_DUMMY8", "Dummy Jun27", new Price(1m), 1, 50m);
        using (var form = new Form { Width = 800, Height = 500, ShowInTaskbar = false })
        {
            var chart = new TradeChart { Dock = DockStyle.Fill };
            form.Controls.Add(chart);
            form.Show();
            chart.BarInterval = new BarInterval(ChartType.Bar, ChartInterval.Minute, 30, 0d);
            chart.LoadChart(market);

            var until = DateTime.Now.AddSeconds(20);
            while (DateTime.Now < until && (chart.PrimaryBars.BarData == null || chart.PrimaryBars.BarData.Count < 30))
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
            }
            var bars = chart.PrimaryBars.BarData;
            Assert.True(bars.Count >= 30, "bars loaded: " + bars.Count);

            // Chaikin money flow: the window's money flow volume over its volume, with the close's
            // place in the bar's range, from -1 at the low to 1 at the high, weighting the volume
            var cmf = chart.AddStudy("CMF").Study;
            var window = Enumerable.Range(bars.Count - 21, 21).Select(i => bars[i]).ToList();
            double flow = window.Sum(b => b.High == b.Low ? 0 : (2 * b.Close - b.Low - b.High) / (b.High - b.Low) * b.Volume);
            var provider = (DALLEDEX.T4Chart.DataProvider.IDataProvider)cmf;
            var last = provider.Data.GetLastItem();
            Assert.Equal(bars.GetLastBar().Time, last.Time);
            Assert.Equal(flow / window.Sum(b => b.Volume), (double)provider.DataDefinition["CMF"].GetFieldValue(last), 9);

            // a volume bar is hit where it is drawn, halfway up
            var vol = chart.AddStudy("VOL").Study;
            chart.GetImage().Dispose();
            var bar = bars[bars.Count - 2];
            Assert.True(vol.HitTest(vol.Panel.GetAnchorPointPosition(StudyMarket.Primary, new AnchorPoint(bar.Time, 0f, bar.Volume / 2.0))));

            // a histogram of the bars' volumes, painted on the volume panel with the buffered
            // bars, has a column at each bar on screen but the last (the live pass paints that
            // one), the leftmost one too: its colour shows halfway up the column
            var timescale = chart.GetTimeScale();
            var range = timescale.GetPlotTimeRange();
            var scale = vol.Panel.ValueScale;
            using (var image = new Bitmap(chart.Width, chart.Height))
            using (var g = Graphics.FromImage(image))
            using (var gc = new DALLEDEX.T4Grid.Util.GraphicsCache())
            {
                g.Clear(Color.White);
                var args = new PaintArgs(vol.Panel, g, gc, vol.Panel.PlotRectangle, range, timescale, null, scale, true, chart.BarInterval, bars.GetLastBar().Time, null);
                var volume = new DALLEDEX.T4Chart.DataProvider.DataField<IBarDataPoint, double>("Volume", b => b.Volume);
                IStudyExtensions.DrawHistogramPlot(vol, args, Pens.Black, Brushes.Lime, bars, volume, 1f);
                var shown = ((DALLEDEX.T4Chart.DataProvider.IDataSource)bars).GetPointsBetween(range, DALLEDEX.T4Grid.Types.RangeType.Enclosed).Cast<IBarDataPoint>()
                                .Where(b => b.Time != bars.GetLastBar().Time).ToList();
                Assert.True(shown.Count >= 10, "bars on screen: " + shown.Count);
                foreach (var b in shown)
                {
                    int x = (int)Math.Round(timescale.GetTimePosition(b.Time));
                    int y = (int)Math.Round((scale.ValuePosition(b.Volume) + scale.ValuePosition(0)) / 2);
                    Assert.True(image.GetPixel(x, y).ToArgb() == Color.Lime.ToArgb(),
                                string.Format("no column at {0:dd HH:mm} ({1}, {2}); bars on screen from {3:dd HH:mm}", b.Time, x, y, shown[0].Time));
                }
            }
            form.Close();
        }
    }

    [Fact]
    public void ComparativeChartHistoryLineViewBuildsASeriesForEachMarket()
    {
        // the front-end's history button shows the history line view: every comparison builds one
        // series a market for it, as for the history bar view
        var markets = new List<IMarket>
        {
            new DummyMarket("XCME_H1", "Hist One", new Price(1m), 1, 50m),
            new DummyMarket("XCME_H2", "Hist Two", new Price(1m), 1, 50m),
        };
        var flags = System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance;
        using (var form = new Form { Width = 800, Height = 500 })
        {
            var chart = new DALLEDEX.T4Chart.ComparativeChart.ComparativeChart { Dock = DockStyle.Fill };
            form.Controls.Add(chart);
            form.Show();
            chart.ComparisonType = DALLEDEX.T4Chart.ComparativeChart.ComparisonType.HistLine;
            chart.SetMarkets(markets);
            foreach (var def in chart.GetAvailableComparisons())
            {
                chart.Comparison = def;
                var panel = ((System.Collections.IEnumerable)typeof(DALLEDEX.T4Chart.ComparativeChart.ComparativeChart)
                    .GetField("mPanels", flags).GetValue(chart)).Cast<object>().First();
                var plot = (DALLEDEX.T4Chart.ComparativeChart.Chart.ChartPlot)panel.GetType().GetField("mChartPlot", flags).GetValue(panel);
                var until = DateTime.Now.AddSeconds(10);
                while (DateTime.Now < until && plot.DataModel.SeriesCount != markets.Count)
                {
                    Application.DoEvents();
                    System.Threading.Thread.Sleep(20);
                }
                Assert.True(markets.Select(m => m.Description).SequenceEqual(plot.DataModel.Series.Select(x => x.SeriesName)), def.Name);
            }
            form.Close();
        }
    }

    [Fact]
    public void MarketProfileChartKeepsItsProfilesWhenItsSettingsAreLoaded()
    {
        var market = new DummyMarket("XCME_PROFILE2", "Profile Jun26", new Price(1m), 1, 50m);
        using (var form = new Form { Width = 800, Height = 600 })
        {
            var chart = new DALLEDEX.T4Chart.MarketProfile.ProfileChart { Dock = DockStyle.Fill };
            form.Controls.Add(chart);
            form.Show();
            chart.LoadMarket(market);
            // the trade handlers on the loaded days' host profiles: each profile's data takes its days' trades
            var newTrade = typeof(DALLEDEX.T4Chart.MarketProfile.ProfileData).GetField("NewTrade", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
            Func<List<Delegate>> handlers = () =>
            {
                var days = chart.HostData.TradeDatesLoaded;
                return Enumerable.Range(0, (days.EndDate - days.StartDate).Days + 1)
                    .Select(i => chart.HostData.GetProfileData(days.StartDate.AddDays(i))).Where(d => d != null)
                    .SelectMany(d => (newTrade.GetValue(d) as Delegate)?.GetInvocationList() ?? new Delegate[0]).ToList();
            };
            var until = DateTime.Now.AddSeconds(20);
            while (DateTime.Now < until && (chart.ChartState != ChartState.DisplayingData || chart.ProfileCollection.Count == 0 || handlers().Count == 0))
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
            }
            Func<HashSet<DateRange>> shown = () => new HashSet<DateRange>(chart.ProfileCollection
                .Cast<DALLEDEX.T4Chart.MarketProfile.Profile>().Select(p => p.DateRange));
            var profiles = shown();
            Assert.NotEmpty(profiles);
            Assert.NotEmpty(handlers());

            // a new TPO interval builds the profiles again: the ones before take no more trades,
            // the loaded days feed only the data of the profiles shown now
            chart.ProfileProperties.MinutesPerSymbol = 15;
            var shownData = chart.ProfileCollection.Cast<DALLEDEX.T4Chart.MarketProfile.Profile>().Select(p => p.Data).ToList();
            Assert.All(handlers(), h => Assert.Contains(shownData, d => ReferenceEquals(d, h.Target)));

            // settings read while the profiles are shown (a saved layout applied) keep them shown;
            // the chart goes on loading earlier days until its view is full and builds the profiles
            // again from all the days it has, so a day that came in meanwhile is shown too
            var doc = new System.Xml.XmlDocument();
            var settings = doc.AppendChild(doc.CreateElement("ChartSettings"));
            chart.SaveChartSettings(settings, false);
            chart.LoadChartSettings(settings);
            Assert.Subset(shown(), profiles);
            form.Close();
        }
    }

    [Fact]
    public void PrintedChartFillsThePageMargins()
    {
        // a rect grown to fit keeps its shape and stays inside the bounds
        Assert.Equal(new Rectangle(5, 5, 100, 50), DALLEDEX.T4Chart.Util.Geometry.ScaleRect(new Rectangle(5, 5, 50, 25),
            new Rectangle(0, 0, 100, 100), DALLEDEX.T4Chart.Util.Geometry.ScaleFlags.ExpandToFit));

        // a chart twice as wide as the margins (400 x 300 at 50, 40) is printed at half size
        // from the margins' corner, across their whole width
        var chart = new TradeChart { Size = new Size(800, 400) };
        var doc = new DALLEDEX.T4Chart.Printing.ChartPrintDocument(chart);
        using (var page = new Bitmap(600, 500))
        {
            using (var g = Graphics.FromImage(page))
            {
                g.Clear(Color.White);
                var args = new System.Drawing.Printing.PrintPageEventArgs(g, new Rectangle(50, 40, 400, 300),
                    new Rectangle(0, 0, 600, 500), new System.Drawing.Printing.PageSettings());
                doc.GetType().GetMethod("OnPrintPage", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                    .Invoke(doc, new object[] { args });
            }
            int back = chart.DisplayProperties.BackColor.ToArgb();
            Assert.Equal(back, page.GetPixel(52, 42).ToArgb());
            Assert.Equal(back, page.GetPixel(447, 237).ToArgb());
            Assert.Equal(Color.White.ToArgb(), page.GetPixel(452, 242).ToArgb());
        }
        chart.Dispose();
    }

    [Fact]
    public void RangeVolumeAndTickBarsBuiltFromLoadedBars()
    {
        // two loaded minute bars (low, high, volume and trade count, trade date) rebuilt into the
        // chart's bars, with a new bar at a change of trade date
        Func<ChartInterval, int, (double lo, double hi, int n, DateTime day)[], int> count = (interval, period, bars) =>
        {
            var args = new DataLoadArgs(ChartType.Bar, new BarInterval(ChartType.Bar, interval, period, 0d), BarRange.Dynamic, false,
                                        SessionTimeRange.Empty, false, true, null);
            var converter = new BarConverter(Market, args, DataSource.Generated);
            for (int i = 0; i < bars.Length; i++)
                converter.AddBar(T0.AddMinutes(i), T0.AddMinutes(i + 1), bars[i].lo, bars[i].hi, bars[i].lo, bars[i].hi,
                                 bars[i].n, 0, 0, bars[i].n, 0, 0, bars[i].day, null, false, DALLEDEX.T4Chart.ChartData.Aggregators.Queueing.None);
            return converter.BarDataSeries.Count;
        };
        // range bars of 4 ticks of 0.25: a span of 1.5 needs a second bar
        Assert.Equal(2, count(ChartInterval.TickRange, 4, new[] { (100.0, 100.5, 1, Day), (100.5, 101.5, 1, Day) }));
        // volume bars of 10 and tick bars of 10 trades, not full when the trade date changes
        Assert.Equal(2, count(ChartInterval.Volume, 10, new[] { (100.0, 101.0, 4, Day), (100.0, 101.0, 3, Day.AddDays(1)) }));
        Assert.Equal(2, count(ChartInterval.Tick, 10, new[] { (100.0, 101.0, 4, Day), (100.0, 101.0, 3, Day.AddDays(1)) }));
    }

    [Fact]
    public void IntervalTimeLabelsAndPartIntervalStepsBack()
    {
        // an afternoon time keeps its hour in an intraday label
        var minute = new DataLoadArgs(new BarInterval(ChartType.Bar, ChartInterval.Minute, 1, 0d));
        Assert.Equal("13:30", minute.FormatTime(Day.AddHours(13.5), DataLoadArgs.IntervalFormatType.Short));
        // one and a half weeks and years back
        var week = new DataLoadArgs(new BarInterval(ChartType.Bar, ChartInterval.Week, 1, 0d));
        Assert.Equal(Day.AddDays(-10.5), week.AddIntervals(Day, -1.5f));
        var year = new DataLoadArgs(new BarInterval(ChartType.Bar, ChartInterval.Year, 1, 0d));
        Assert.Equal(Day.AddYears(-1).AddDays(-182), year.AddIntervals(Day, -1.5f));
    }

    [Fact]
    public void ScriptMarketFieldsReadTheMarketOfTheBar()
    {
        // the ES market: a quarter-point tick at 50 a point is worth 12.5
        var bars = new BarDataSeries(Market, new DataLoadArgs(new BarInterval(ChartType.Bar, ChartInterval.Minute, 1, 0d)), DataSource.Generated);
        bars.AddDataPoint(new BarDataPointF(T0, T0.AddMinutes(1), 9, 11, 8, 10, 100, 40, 60, 10, 4, 6, Day, Market, false));
        Assert.Equal(new double?[] { 12.5 }, Values(new ScriptInterpreter(bars, "T = TICKVALUE;"), 1));

        // bars that carry no market have no values of one
        foreach (var script in new[] { "T = TICKVALUE;", "T = CASH(CLOSE);", "T = NUMERATOR;" })
            Assert.Equal(new double?[] { null, null }, Values(new ScriptInterpreter(MinuteBars(10, 11), script), 2));

        // the settlement of a bar is the last one before its close, also when it is the only one
        // or a later one follows; the first settlement after a time is the later one
        var settled = MinuteBars(10);
        settled.AddSettlement(new Settlement(Day.AddDays(-1), T0.AddDays(-1), 5));
        Assert.Equal(new double?[] { 5 }, Values(new ScriptInterpreter(settled, "S = SETTLE;"), 1));
        settled.AddSettlement(new Settlement(Day.AddDays(1), T0.AddDays(1), 7));
        Assert.Equal(new double?[] { 5 }, Values(new ScriptInterpreter(settled, "S = SETTLE;"), 1));
        Assert.Equal(7, settled.Settlements.GetClosestGreaterItem(T0).Value);
    }

    [Fact]
    public void ValueScaleOfPositiveDataStartsBelowItsLowestValue()
    {
        // a scale that need not reach zero: 99..190 in units of 20, with a fifth of a unit beyond
        // each end, runs from 80 to 200
        var scale = new DALLEDEX.T4Chart.Scales.ValueScale(null, new DALLEDEX.T4Chart.Scales.ValueScaleOptions { BehaviorOptions = ScaleBehavior.None });
        scale.SetScaleRange(new DALLEDEX.T4Grid.Types.Range<double>(99, 190));
        Assert.Equal(new[] { 80d, 200d }, new[] { scale.ScaleRange.Start, scale.ScaleRange.End });
    }

    [Fact]
    public void DrawingHandlesMoveTheAnchorTheyAreDrawnOn()
    {
        var market = new DummyMarket("XCME_DUMMY5", "Dummy Mar27", new Price(1m), 1, 50m);
        using (var form = new Form { Width = 800, Height = 500 })
        {
            var chart = new TradeChart { Dock = DockStyle.Fill };
            form.Controls.Add(chart);
            form.Show();
            chart.BarInterval = new BarInterval(ChartType.Bar, ChartInterval.Minute, 30, 0d);
            chart.LoadChart(market);
            var until = DateTime.Now.AddSeconds(20);
            while (DateTime.Now < until && (chart.PrimaryBars.BarData == null || chart.PrimaryBars.BarData.Count < 10))
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
            }
            var bars = chart.PrimaryBars.BarData;
            var panel = chart.PrimaryBars.Panel;
            DateTime early = bars[bars.Count - 10].Time, late = bars[bars.Count - 6].Time;
            double price = bars[bars.Count - 6].Close;
            int bar = (int)chart.GetTimeScale().IntervalSize;

            // each drawn from right to left, then its left handle dragged past the right end
            foreach (var tool in new[] { ChartTool.TrendLine, ChartTool.FanLines, ChartTool.InfoBox, ChartTool.PriceMeasure })
            {
                var drawing = DALLEDEX.T4Chart.UserObjects.UserObject.CreateUserObject(tool, panel, StudyMarket.Primary,
                    new[] { new AnchorPoint(late, 0f, price), new AnchorPoint(early, 0f, price) }, false);
                panel.AddUserObject(drawing);
                drawing.ObjectState = DALLEDEX.T4Chart.UserObjects.ObjectState.Selected;
                chart.GetImage().Dispose();
                var left = panel.GetAnchorPointPosition(StudyMarket.Primary, drawing.Points[1]);
                int right = panel.GetAnchorPointPosition(StudyMarket.Primary, drawing.Points[0]).X;
                // (the info box's handle is its left edge, half a bar out)
                if (tool == ChartTool.InfoBox) left.X -= bar / 2;
                drawing.MouseDown(new MouseEventArgs(MouseButtons.Left, 1, left.X, left.Y, 0));
                drawing.MouseMove(new MouseEventArgs(MouseButtons.Left, 0, right + 2 * bar, left.Y, 0));
                drawing.MouseMove(new MouseEventArgs(MouseButtons.Left, 0, right + 3 * bar, left.Y, 0));
                drawing.MouseUp(new MouseEventArgs(MouseButtons.Left, 1, right + 3 * bar, left.Y, 0));
                Assert.Equal(late, drawing.Points[0].Time);
                Assert.True(drawing.Points[1].Time > late, tool + ": " + drawing.Points[1].Time);
                panel.DeleteUserObject(drawing);
            }
            form.Close();
        }
    }
}
