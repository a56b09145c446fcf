using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.Composition.Hosting;
using System.Linq;
using DALLEDEX.Plugin;
using DALLEDEX.Plugin.Chart;
using DALLEDEX.Plugin.Chart.Computations;
using DALLEDEX.Plugin.Chart.DataProvider;
using Xunit;

/// <summary>
/// 018: a study written against the plug-in SDK, found through its MEF export as the chart finds
/// plug-ins, computes its values from the bars it is given.
/// </summary>
public class PluginTests
{
    // ---- a plug-in study, as an author writes it

    public class RangePoint : DataPoint
    {
        public RangePoint(DateTime time, double value, int index) : base(time, value, index) { }

        [DataValueExport("Range", IsPrimary = true, FormatString = "{0:N1}")]
        public double Range { get { return Value; } }
    }

    /// <summary>
    /// Average bar range (High - Low) over the last three bars.
    /// </summary>
    [ChartStudy("8b2c1b52-3f55-4c1e-9d55-2a51f0c1e001", "AVGRNG", "Average Range", "Average bar range", StudyCategory.Volatility)]
    public class AverageRangeStudy : ChartStudy<RangePoint>
    {
        public const int Periods = 3;

        public override string StudyName { get { return "AVGRNG"; } }

        public override int PreceedingIntervals { get { return Periods; } }

        public override void ComputeStudy(UpdateArgs<RangePoint> args)
        {
            // recompute from the update's start point on (all bars when there is none)
            int start = 0;
            if (args.StartPt != null)
            {
                Data.PurgePointsFollowing(args.StartPt.Time);
                start = args.StartPt.DataIndex;
            }
            var bars = args.BarData;
            for (int i = Math.Max(start, Periods - 1); i < bars.Count; i++)
            {
                decimal sum = 0;
                for (int j = i - Periods + 1; j <= i; j++)
                    sum += bars[j].High - bars[j].Low;
                Data.AddDataPoint(new RangePoint(bars[i].Time, (double)(sum / Periods), i));
            }
        }

        public override void RenderStudy(RenderArgs p)
        {
        }
    }

    // ---- what the host hands the study

    class Bar : IBarDataPoint
    {
        public Bar(DateTime time, decimal high, decimal low)
        {
            Time = time; TradeDate = time.Date; CloseTime = time.AddMinutes(1);
            High = high; Low = low; Open = low; Close = high;
        }
        public DateTime TradeDate { get; }
        public DateTime Time { get; }
        public DateTime CloseTime { get; }
        public decimal Open { get; }
        public decimal High { get; }
        public decimal Low { get; }
        public decimal Close { get; }
        public int Volume { get { return 1; } }
        public int VolumeAtBid { get { return 0; } }
        public int VolumeAtOffer { get { return 1; } }
        public int Trades { get { return 1; } }
        public int TradesAtBid { get { return 0; } }
        public int TradesAtOffer { get { return 1; } }
        public bool IsLive { get { return false; } }
    }

    class Series<T> : List<T>, IDataSeries<T>
    {
    }

    class Bars : Series<IBarDataPoint>, IBarDataSeries
    {
        public IDataSeries<IMarketState> MarketStates { get; } = new Series<IMarketState>();
        public IDataSeries<IMarketSettlement> MarketSettlements { get; } = new Series<IMarketSettlement>();
        public IDataSeries<ITradeDate> TradeDates { get; } = new Series<ITradeDate>();
    }

    class Update : IUpdateArgs
    {
        public IMarket Market { get { return null; } }
        public IChartDataArgs ChartDataArgs { get { return null; } }
        public IBarDataSeries BarData { get; set; }
        public IDataPoint StartPt { get; set; }
    }

    class SummaryRequest : ISummaryArgs
    {
        public DateTime TrackTime { get; set; }
        public IMarket Market { get { return null; } }
        public IChartDataArgs ChartDataArgs { get { return null; } }
        public DataSeries DataSnapshot { get; set; }
    }

    static readonly DateTime T0 = new DateTime(2026, 3, 2, 9, 30, 0);

    static Bars MakeBars(params decimal[] ranges)
    {
        var bars = new Bars();
        for (int i = 0; i < ranges.Length; i++)
            bars.Add(new Bar(T0.AddMinutes(i), 100 + ranges[i], 100));
        return bars;
    }

    static IChartStudy LoadPlugin(out IChartStudyMetadata metadata)
    {
        // as the chart loads the DLLs of the plug-in folder: MEF over the plug-in's assembly
        using (var container = new CompositionContainer(new AssemblyCatalog(typeof(AverageRangeStudy).Assembly)))
        {
            var export = container.GetExports<IChartStudy, IChartStudyMetadata>()
                                  .Single(e => e.Metadata.Mnemonic == "AVGRNG");
            metadata = export.Metadata;
            return export.Value;
        }
    }

    [Fact]
    public void PluginStudyIsFoundAndComputesFromTheBars()
    {
        IChartStudyMetadata metadata;
        IChartStudy study = LoadPlugin(out metadata);
        Assert.Equal("Average Range", metadata.Name);
        Assert.Equal(StudyCategory.Volatility, metadata.Category);

        study.ComputeStudy(new Update { BarData = MakeBars(1, 2, 3, 4, 8) });

        var values = study.Data.Cast<RangePoint>().Select(p => p.Range).ToArray();
        Assert.Equal(new[] { 2.0, 3.0, 5.0 }, values);
        Assert.Equal(T0.AddMinutes(2), study.Data.GetFirstItem().Time);

        // the summary is built from the [DataValueExport] property
        var summary = study.GetSummaries(new SummaryRequest { TrackTime = T0.AddMinutes(4), DataSnapshot = study.Data.GetSnapshot() }).Single();
        Assert.Equal("AVGRNG 5.0", summary.SummaryText);
    }

    [Fact]
    public void UpdateFromTheLastPointRecomputesOnlyTheTail()
    {
        IChartStudyMetadata metadata;
        IChartStudy study = LoadPlugin(out metadata);
        var bars = MakeBars(1, 2, 3, 4);
        study.ComputeStudy(new Update { BarData = bars });
        Assert.Equal(2, study.Data.Count);

        // the live bar grows and a new one comes: the update starts at the last computed point
        bars[3] = new Bar(T0.AddMinutes(3), 106, 100);
        bars.Add(new Bar(T0.AddMinutes(4), 103, 100));
        study.ComputeStudy(new Update { BarData = bars, StartPt = study.Data.GetLastItem() });

        var values = study.Data.Cast<RangePoint>().Select(p => p.Range).ToArray();
        Assert.Equal(new[] { 2.0, 11.0 / 3, 4.0 }, values);
    }

    [Fact]
    public void DataSeriesFindsPointsByTime()
    {
        var series = new DataSeries();
        for (int i = 0; i < 5; i++)
            series.AddDataPoint(new DataPoint(T0.AddMinutes(2 * i), i, i));

        Assert.Equal(2.0, ((DataPoint)series.GetNearestItem(T0.AddMinutes(4.9))).Value);
        Assert.Equal(3.0, ((DataPoint)series.GetNearestItem(T0.AddMinutes(5.1))).Value);
        Assert.Equal(1.0, ((DataPoint)series.GetPreceedingItem(T0.AddMinutes(4))).Value);
        Assert.Equal(3.0, ((DataPoint)series.GetNextItem(T0.AddMinutes(4))).Value);

        // the start is left out, the end kept
        var between = series.GetPointsBetween(new TimeRange(T0.AddMinutes(2), T0.AddMinutes(6)), DALLEDEX.T4Grid.Types.RangeType.ExcludeStart);
        Assert.Equal(new[] { 2.0, 3.0 }, between.Cast<DataPoint>().Select(p => p.Value).ToArray());

        // a snapshot keeps its points when the series changes, and refuses changes itself
        var snapshot = series.GetSnapshot();
        series.PurgePointsFollowing(T0.AddMinutes(3));
        Assert.Equal(2, series.Count);
        Assert.Equal(5, snapshot.Count);
        snapshot.AddDataPoint(new DataPoint(T0.AddMinutes(20), 9, 9));
        Assert.Equal(5, snapshot.Count);
    }

    [Fact]
    public void MovingAveragesFollowASteadyFall()
    {
        // closes 100, 99, ..., 81
        var bars = new Bars();
        for (int i = 0; i < 20; i++)
            bars.Add(new Bar(T0.AddMinutes(i), 100 - i, 99 - i));

        // A steady trend has an efficiency ratio of 1: after the seed (99) the adaptive average
        // moves (2/3)^2 of the way to the close (97).
        var ama = new BarMovingAverage(MovingAverageType.Adaptive, AvgPriceType.Closing, 3);
        ama.SetExConfig("FastSCPeriods", 2);
        ama.SetExConfig("SlowSCPeriods", 30);
        ama.ReCompute(bars);
        Assert.Equal(99 - 8.0 / 9, ((DataPoint)ama.Data[1]).Value, 9);

        // A Hull average of a straight line lies on it, over bars and over another provider.
        var hma = new BarMovingAverage(MovingAverageType.HMA, AvgPriceType.Closing, 9);
        hma.ReCompute(bars);
        Assert.Equal(81.0, ((DataPoint)hma.Data.GetLastItem()).Value, 9);
        var closes = new BarMovingAverage(MovingAverageType.SMA, AvgPriceType.Closing, 1);
        closes.ReCompute(bars);
        var hull = new MovingAverage(closes, closes.DataDefinition.PrimaryField, MovingAverageType.HMA, 9);
        hull.ReCompute();
        Assert.Equal(81.0, ((DataPoint)hull.Data.GetLastItem()).Value, 9);
    }
}
