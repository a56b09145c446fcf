using System;
using DALLEDEX.Plugin.Chart.DataProvider;

namespace DALLEDEX.Plugin.Chart.Computations
{
  /// <summary>
  /// Rolling linear regression: for each bar from index Periods-1 onward, a fit over the last
  /// Periods bar prices. With Periods=3, bar 2 is fitted on bars 2, 1, 0.
  /// </summary>
  class BarLinearRegression : IDataProvider
  {
    public static readonly DataDefinition DataDef;

    /// <summary>
    /// Built once per type and shared by all instances. Field "a" is the primary field and is a
    /// tick price.
    /// </summary>
    static BarLinearRegression()
    {
      // Create a data definition for the linear regression indicator, and add the fields/functions (readonly)
      DataDef = new DataDefinition("LR", typeof(LRValue));
      DataDef.AddDataField(new DataField<LRValue, double>("a", (v) => v.a, true, "", true, true));
      DataDef.AddDataField(new DataField<LRValue, double>("b", (v) => v.b, false, "", false, true));
      DataDef.AddDataField(new DataField<LRValue, double>("STDDEV", (v) => v.StdDev, false, "", false, true));
      DataDef.AddDataField(new DataField<LRValue, double>("STDERR", (v) => v.StdErr, false, "", false, true));
    }

    /// <summary>
    /// Data Definition for the LR Linear Regression data provider. Use this definition to consume the data provided by this object.
    /// </summary>
    public DataDefinition DataDefinition => DataDef;

    /// <summary>
    /// The primary consumable data for this provider object
    /// </summary>
    public IDataSource Data => mData;

    /// <summary>
    /// Underlying linear regression data series
    /// </summary>
    private DataSeries mData = new DataSeries();

    [DataPointExport("LReg")]
    public class LRValue : DataPoint
    {
      [DataValueExport("a", IsPrimary = true, IsMarketPrice = true)]
      public readonly double a;

      [DataValueExport("d", IsPrimary = false, IsMarketPrice = true)]
      public readonly double b;

      [DataValueExport("STDDEV", IsMarketPrice = false, FormatString = "{0:N2}")]
      public readonly double StdDev;

      [DataValueExport("STDERR", IsMarketPrice = false, FormatString = "{0:N2}")]
      public readonly double StdErr;

      public LRValue(DateTime time, double aval, double bval, double stddev, double stderr, int idx) : base(time, aval, idx)
      {
        a = aval; b = bval; StdDev = stddev; StdErr = stderr;
      }
    }

    /// <summary>
    /// Chooses which price of each bar is fitted, through BarMovingAverage.GetBarPrice.
    /// </summary>
    private readonly AvgPriceType PriceType;
    private readonly int Periods;

    private DataProvider.DataField mOpenField;
    private DataProvider.DataField mHighField;
    private DataProvider.DataField mLowField;
    private DataProvider.DataField mCloseField;

    /// <summary>
    /// At least two points are needed for a line fit; fewer throws.
    /// </summary>
    public BarLinearRegression(AvgPriceType pricetype, int periods)
    {
      if (periods < 2)
        throw new ArgumentException(
            String.Format("Linear regression computation minimum periods value is 2. {0} passed as parameter.", periods), nameof(periods));
      PriceType = pricetype;
      Periods = periods;
    }

    /// <summary>
    /// Full rebuild: the series is cleared first so no stale points remain.
    /// </summary>
    public void ReCompute(IBarDataSeries series)
    {
      mData.Clear();
      Compute(series, null);
    }

    /// <summary>
    /// startPt is not used. The restart point is the last computed value, so that bar is computed
    /// again with its updated prices.
    /// </summary>
    public void Update(IBarDataSeries series, DateTime startPt)
    {
      if (mData.Count == 0)
      {
        Compute(series, null);
      }
      else
      {
        var startpt = mData.GetLastItem() as LRValue;
        Compute(series, startpt);
      }
    }

    public void Reset()
    {
      mData.Clear();
    }

    #region private
    /// <summary>
    /// With fewer bars than Periods nothing is computed and the existing data stays unchanged.
    /// </summary>
    private void Compute(IBarDataSeries series, LRValue startpt)
    {
      // validate inputs
      if (series.Count < Periods)
        return;

      // NOTE:
      // If atStart value index > 0, that entry is included to maintain a  
      // complete visible plot during a single bar update.
      mData.BeginUpdate();

      try
      {
        // A null startpt means computing from bar 0. Otherwise it resumes at the last stored
        // point's DataIndex.
        int startIdx = 0;
        if (startpt != null)
          startIdx = startpt.DataIndex;
        // Re-compute from the data point start pt to the latest bar
        for (int idx = startIdx; idx < series.Count; idx++)
        {
          // Bars before the first full window are skipped, so the output has no points for indices
          // 0 to Periods-2.
          if (idx < Periods - 1)
            continue;

          // current bar
          var cbar = series[idx];

          // linear regression for each bar using input periods
          LinearRegression r = new LinearRegression();
          // x is the lag, with the current bar at x=0 and older bars at larger x, so the intercept
          // a is the fitted value at the current bar.
          for (int i = 0; i < Periods; i++)
          {
            var bar = series[idx - i];
            var px = BarMovingAverage.GetBarPrice(bar, PriceType);
            r.AddPoint(i, px);
          }

          // calculate regression
          r.Compute();

          // save calculation results into LRValue
          if (r.Computed)
            mData.AddDataPoint(new LRValue(cbar.Time, r.a, r.b, r.StdDevY, r.StdError, idx));
          else
          {
            // The first failed fit stops the loop; later bars are left uncomputed until the next
            // update.
            Tracing.ErrorTrace("BarLinearRegression.Compute(), Regression failed.");
            return;
          }
        }
      }
      catch (Exception ex)
      {
        // Exceptions are traced and swallowed, so points already added stay in the series.
        Tracing.ErrorTrace("BarLinearRegression.Compute(), Computation failed. {0}", ex);
      }
      finally
      {
        // NOTE: End update must be called when updates are complete to re-sync data bounds on the underlying data series.
        mData.EndUpdate();
      }
    }
    #endregion
  }
} 
