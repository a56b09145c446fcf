namespace DALLEDEX.Plugin.Chart
{
  /// <summary>
  /// Typed wrapper over IUpdateArgs; T only shapes StartPt.
  /// </summary>
  public class UpdateArgs<T> where T : class, DataProvider.IDataPoint
  {
    private IUpdateArgs Args { get; }

    internal UpdateArgs(IUpdateArgs args)
    {
      Args = args;
    }

    /// <summary>
    /// Read through to the wrapped args on every access.
    /// </summary>
    public IMarket Market { get { return Args.Market; } }

    public IChartDataArgs ChartDataArgs { get { return Args.ChartDataArgs; } }

    /// <summary>
    /// Quote/Trade/Intraday bar data series
    /// </summary>
    public IBarDataSeries BarData { get { return Args.BarData; } }

    /// <summary>
    /// Returns starting point of the update.  Typically this will be the last data point in the
    /// current data series
    /// </summary>
    public T StartPt { get { return Args.StartPt as T; } }
  }
}
