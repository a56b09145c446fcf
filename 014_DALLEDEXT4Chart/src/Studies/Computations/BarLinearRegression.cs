/*
 * Builds a chart study series from the provider's bars. The constructor looks up the price fields,
 * and Compute fits one regression per bar and adds an LRValue to the study's own DataSeries. That
 * series' update event is re-raised to the study's listeners. ReCompute clears and fits every bar,
 * Update resumes at the last stored bar, and Reset only clears. Each run brackets its adds with
 * BeginUpdate and EndUpdate, and EndUpdate runs even when the run fails.
 */
using System;
using System.Collections;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Util;

namespace DALLEDEX.T4Chart.Studies.Computations
{
  /// <summary>
  /// Least-squares line through the last Periods bar prices at each bar, the current bar at x = 0
  /// and older bars at larger x: "a" is the fitted value at the current bar, "b" the slope,
  /// STDDEV the prices' standard deviation and STDERR the standard error of the fit. The first
  /// value stands at bar Periods - 1.
  /// </summary>
  internal class BarLinearRegression : IComputation
  {
    /// <summary>
    /// One study point. DataIndex is the position of its bar in the provider's data, and Update
    /// uses it to know where to resume.
    /// </summary>
    public class LRValue : IDataPointValue
    {
      private readonly DateTime mTime;

      public readonly double a;
      public readonly double b;
      public readonly double StdDev;
      public readonly double StdErr;
      public readonly int DataIndex;

      public LRValue(DateTime time, double aval, double bval, double stddev, double stderr, int idx)
      {
        mTime = time;
        a = aval;
        b = bval;
        StdDev = stddev;
        StdErr = stderr;
        DataIndex = idx;
      }

      public double Value { get { return a; } }

      public DateTime Time { get { return mTime; } }

      /// <summary>
      /// Through the interface the whole point is returned, so the data fields below can read a, b,
      /// StdDev and StdErr from it, while Value above gives only a.
      /// </summary>
      object IDataSourceValue.Value { get { return this; } }
    }

    public static readonly DataDefinition DataDef;

    /// <summary>
    /// The definition is static, so every instance shares the same four fields, and each field
    /// reads its number from an LRValue through its lambda.
    /// </summary>
    static BarLinearRegression()
    {
      DataDef = new DataDefinition("LR", typeof(LRValue));
      DataDef.AddDataField(new DataField<LRValue, double>("a", v => v.a, true, "", true, true));
      DataDef.AddDataField(new DataField<LRValue, double>("b", v => v.b, false, "", false, true));
      DataDef.AddDataField(new DataField<LRValue, double>("STDDEV", v => v.StdDev, false, "{0:N2}", false, true));
      DataDef.AddDataField(new DataField<LRValue, double>("STDERR", v => v.StdErr, false, "{0:N2}", false, true));
    }

    private readonly IDataProvider mProvider;
    private readonly MAPriceType mPriceType;
    private readonly int mPeriods;
    private readonly DataSeries mData = new DataSeries();
    private readonly DataField mOpenField;
    private readonly DataField mHighField;
    private readonly DataField mLowField;
    private readonly DataField mCloseField;

    public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

    public BarLinearRegression(IDataProvider provider, MAPriceType pricetype, int periods)
    {
      // A line needs at least two points to have a slope, so a single period is refused.
      if (periods < 2)
      {
        throw new ArgumentException(
          string.Format("Linear regression computation minimum periods value is 2. {0} passed as parameter.", periods), "periods");
      }

      mProvider = provider;
      mPriceType = pricetype;
      mPeriods = periods;
      // Field lookups by name are made once here and reused for every bar in Price.
      mOpenField = provider.DataDefinition["OPEN"];
      mHighField = provider.DataDefinition["HIGH"];
      mLowField = provider.DataDefinition["LOW"];
      mCloseField = provider.DataDefinition["CLOSE"];
      mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
    }

    /// <summary>
    /// Handler exceptions are traced and swallowed, so a failing listener cannot stop a computation
    /// run.
    /// </summary>
    private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
    {
      try
      {
        DataSourceUpdated?.Invoke(this, e);
      }
      catch (Exception err)
      {
        Tracing.ErrorTrace("BarLinearRegression.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", err);
      }
    }

    public DataDefinition DataDefinition { get { return DataDef; } }
    public IDataSource Data { get { return mData; } }

    public void ReCompute()
    {
      mData.Clear();
      Compute(0);
    }

    public void Update()
    {
      // the last point is computed again: its bar may have changed since
      var last = mData.Count > 0 ? mData.GetLastItem() as LRValue : null;
      Compute(last != null ? last.DataIndex : 0);
    }

    public void Reset()
    {
      mData.Clear();
    }

    /// <summary>
    /// Close is read for every bar, even when the chosen price type doesn't use it. For High 12,
    /// Low 8, Close 11: Average is 10, Typical is 31 / 3 ≈ 10.33, and Weighted is (12 + 8 + 11 +
    /// 11) / 4 = 10.5.
    /// </summary>
    private double Price(IDataSourceValue bar)
    {
      double close = Convert.ToDouble(mCloseField.GetFieldValue(bar));
      switch (mPriceType)
      {
        case MAPriceType.Opening: return Convert.ToDouble(mOpenField.GetFieldValue(bar));
        case MAPriceType.High: return Convert.ToDouble(mHighField.GetFieldValue(bar));
        case MAPriceType.Low: return Convert.ToDouble(mLowField.GetFieldValue(bar));
        case MAPriceType.Average: return (Convert.ToDouble(mHighField.GetFieldValue(bar)) + Convert.ToDouble(mLowField.GetFieldValue(bar))) / 2.0;
        case MAPriceType.Typical: return (Convert.ToDouble(mHighField.GetFieldValue(bar)) + Convert.ToDouble(mLowField.GetFieldValue(bar)) + close) / 3.0;
        case MAPriceType.Weighted: return (Convert.ToDouble(mHighField.GetFieldValue(bar)) + Convert.ToDouble(mLowField.GetFieldValue(bar)) + close + close) / 4.0;
        default: return close;
      }
    }

    private void Compute(int start)
    {
      // Too few bars for one full window gives no points at all.
      if (mProvider.Data.Count < mPeriods) return;

      mData.BeginUpdate();
      try
      {
        // The loop never starts below Periods - 1, the first bar with a full window behind it;
        // with Periods 3 and 5 bars it fits bars 2, 3 and 4.
        for (int idx = Math.Max(start, mPeriods - 1); idx < mProvider.Data.Count; idx++)
        {
          var r = new LinearRegression();
          // x = i runs backwards in time, so at bar 2 the points are (0, P2), (1, P1) and (2, P0),
          // and prices that rise over time give a negative slope b.
          for (int i = 0; i < mPeriods; i++)
            r.AddPoint(i, Price(mProvider.Data[idx - i]));
          r.Compute();
          // A failed fit ends the whole run: later bars get no points, though the points already
          // added stay and EndUpdate still runs.
          if (!r.Computed)
          {
            Tracing.ErrorTrace("BarLinearRegression.Compute(), Regression failed.");
            return;
          }
          mData.AddDataPoint(new LRValue(mProvider.Data[idx].Time, r.a, r.b, r.StdDevY, r.StdError, idx));
        }
      }
      catch (Exception e)
      {
        // The exception is traced, not rethrown, so callers of ReCompute and Update never see it.
        Tracing.ErrorTrace("BarLinearRegression.Compute(), Computation failed. {0}", e);
      }
      finally
      {
        mData.EndUpdate();
      }
    }

    public IEnumerator GetEnumerator()
    {
      return mData.GetEnumerator();
    }
  }
}
