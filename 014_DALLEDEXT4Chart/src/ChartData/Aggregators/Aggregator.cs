// AGGREGATORS: Calculate OHLCV from a bar collection.

namespace DALLEDEX.T4Chart.ChartData.Aggregators {
    static class Aggregator {
       public static IAggregator CreateAggregator(BarDataSeries series) {
            // Chart-type checks run first, so HeikenAshi, Renko and PointAndFigure charts get
            // their own aggregator even when the bar interval is Volume.
            if (series.Args.ChartType == ChartType.HeikenAshi) { return new HeikinAshiAggregator(series); }
            if (series.Args.ChartType == ChartType.Renko) { return new RenkoAggregator(series); }
            if (series.Args.ChartType == ChartType.PointAndFigure) { return new PointAndFigureAggregator(series); }
            // Only other chart types reach this; a Volume interval picks VolumeAggregator,
            // anything else TimeAggregator.
            if (series.Args.BarInterval.Interval == ChartInterval.Volume) { return new VolumeAggregator(series); }
            // Default/Linear:
            return new TimeAggregator(series);
        }
    }
}
