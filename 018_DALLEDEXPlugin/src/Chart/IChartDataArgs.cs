namespace DALLEDEX.Plugin.Chart
{
   /// <summary>
   /// Provides chart data arguments to studies.
   /// </summary>
    public interface IChartDataArgs
    {
      /// <summary>
      /// Gets the bar interval of the data as described by the chart setup.
      /// </summary>
      BarInterval BarInterval { get; }

      /// <summary>
      /// Gets the bar period of the data as described by the chart setup.
      /// </summary>
      int BarPeriod { get; }
    }
}
