/*
 * Adapts the chart's internal market, data-load arguments and bar series to the plugin-facing
 * summary and update argument interfaces. Each constructor builds its wrappers once, so every
 * property read returns the same wrapper instance.
 */
using System;
using DALLEDEX.Plugin;
using DALLEDEX.Plugin.Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;

namespace DALLEDEX.T4Chart.Studies.Plugin
{
    internal class PluginSummaryArgs : ISummaryArgs
    {
        public PluginSummaryArgs(DateTime time, DALLEDEX.T4Chart.MarketData.IMarket market, DataLoadArgs dataArgs, DALLEDEX.Plugin.Chart.DataSeries dataSnapshot)
        {
            TrackTime = time;
            Market = new PluginMarketDefinition(market);
            ChartDataArgs = new PluginChartDataArgs(dataArgs);
            // Unlike the market and load arguments, the snapshot is stored as passed in, without a
            // wrapper.
            DataSnapshot = dataSnapshot;
        }

        public DateTime TrackTime { get; }

        public DALLEDEX.Plugin.IMarket Market { get; }

        public IChartDataArgs ChartDataArgs { get; }

        public DALLEDEX.Plugin.Chart.DataSeries DataSnapshot { get; }
    }

    internal class PluginUpdateArgs : IUpdateArgs
    {
        /// <summary>
        /// Holds the concrete wrapper, which ChartDataArgs exposes through the interface type.
        /// </summary>
        private readonly PluginChartDataArgs mChartDataArgs;
        public PluginUpdateArgs(DALLEDEX.T4Chart.MarketData.IMarket market, BarDataSeries series, DALLEDEX.Plugin.Chart.DataProvider.IDataPoint startPt)
        {
            Market = new PluginMarketDefinition(market);
            // The load arguments are taken from the series itself, so a null series fails here
            // before any property is set.
            mChartDataArgs = new PluginChartDataArgs(series.Args);
            BarData = new PluginBarDataSnapshot(series);
            StartPt = startPt;
        }

        public DALLEDEX.Plugin.IMarket Market { get; }

        public IChartDataArgs ChartDataArgs => mChartDataArgs;

        public IBarDataSeries BarData { get; }

        public DALLEDEX.Plugin.Chart.DataProvider.IDataPoint StartPt { get; }
    }
}
