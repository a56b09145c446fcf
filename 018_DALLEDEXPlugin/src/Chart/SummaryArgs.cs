using System;

namespace DALLEDEX.Plugin.Chart
{
  /// <summary>
  /// Typed read-only view over ISummaryArgs; T is not used by any member shown here.
  /// </summary>
  public class SummaryArgs<T> where T : class, DataProvider.IDataPoint
  {
    private ISummaryArgs Args { get; }

    internal SummaryArgs(ISummaryArgs args)
    {
      Args = args;
    }

    /// <summary>
    /// Time of mouse location in chart (timewise)
    /// </summary>
    public DateTime TrackTime { get { return Args.TrackTime; } }
    
    /// <summary>
    /// Every property reads through to the wrapped args each time, so values follow the underlying
    /// object rather than a copy.
    /// </summary>
    public IMarket Market { get { return Args.Market; } }

    public IChartDataArgs ChartDataArgs { get { return Args.ChartDataArgs; } }

    /// <summary>
    /// Read only series of the chart indicator(s) with time value less than or equal to TrackTime
    /// </summary>
    public DataSeries DataSnapshot { get { return Args.DataSnapshot; } }
  }
}
