using DALLEDEX.Plugin.Chart.DataProvider;

namespace DALLEDEX.Plugin.Chart
{
   /// <summary>
   /// Provides an interface to arguments used when a study requests an update.
   /// </summary>
    public interface IUpdateArgs
    {
      /// <summary>
      /// Gets the market instance.
      /// </summary>
      IMarket Market { get; }

      /// <summary>
      /// Gets the chart data.
      /// </summary>
      IChartDataArgs ChartDataArgs { get; }

      /// <summary>
      /// Gets the bar data for a study to compute.
      /// </summary>
      IBarDataSeries BarData { get; }

      /// <summary>
      /// Gets the requested starting point in the data.
      /// </summary>
      IDataPoint StartPt { get; }
    }
}
