/*
 * Computes one true-range point per bar from the provider's high, low and close fields. The points
 * go into the study's own DataSeries, whose update event is re-raised to the study's listeners.
 * ReCompute clears and starts at bar 0, Update restarts at the last stored bar so that bar is
 * computed again, and Reset only clears. Each point needs only its bar and the close before it, so
 * no state carries between points.
 */
using System;
using System.Collections;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;

namespace DALLEDEX.T4Chart.Studies.Computations
{
  /// <summary>
  /// True range of each bar, with the buying and selling pressure the Ultimate Oscillator sums:
  /// TR = max(High, previous Close) - min(Low, previous Close), BP = Close - min(Low, previous
  /// Close), SP = max(High, previous Close) - Close. The first bar has no previous close and uses
  /// its own High and Low.
  /// </summary>
  internal class BarTR : IComputation
  {
    /// <summary>
    /// DataIndex is the bar's position in the provider's data; Update resumes from it.
    /// </summary>
    public class TRValue : IDataPointValue
    {
      private readonly DateTime mTime;

      public readonly double TR;
      public readonly double BP;
      public readonly double SP;
      public readonly int DataIndex;

      public TRValue(DateTime time, double tr, double bp, double sp, int idx)
      {
        mTime = time;
        TR = tr;
        BP = bp;
        SP = sp;
        DataIndex = idx;
      }

      public double Value { get { return TR; } }

      public DateTime Time { get { return mTime; } }

      object IDataSourceValue.Value { get { return this; } }
    }

    /// <summary>
    /// The definition is private and static, so every instance shares it, and other classes reach
    /// it only through the DataDefinition property.
    /// </summary>
    private static readonly DataDefinition DataDef;

    static BarTR()
    {
      DataDef = new DataDefinition("TR", typeof(TRValue));
      DataDef.AddDataField(new DataField<TRValue, double>("TR", v => v.TR, true, "", true, true));
      DataDef.AddDataField(new DataField<TRValue, double>("BP", v => v.BP, false, "", true, true));
      DataDef.AddDataField(new DataField<TRValue, double>("SP", v => v.SP, false, "", true, true));
    }

    private readonly IDataProvider mProvider;
    private readonly DataSeries mData = new DataSeries();
    private readonly DataField mHighField;
    private readonly DataField mLowField;
    private readonly DataField mCloseField;

    public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

    public BarTR(IDataProvider provider)
    {
      mProvider = provider;
      mHighField = provider.DataDefinition["HIGH"];
      mLowField = provider.DataDefinition["LOW"];
      mCloseField = provider.DataDefinition["CLOSE"];
      mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
    }

    private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
    {
      try
      {
        DataSourceUpdated?.Invoke(this, e);
      }
      catch (Exception err)
      {
        Tracing.ErrorTrace("BarTR.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", err);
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
      var last = mData.Count > 0 ? mData.GetLastItem() as TRValue : null;
      Compute(last != null ? last.DataIndex : 0);
    }

    public void Reset()
    {
      mData.Clear();
    }

    private void Compute(int start)
    {
      mData.BeginUpdate();
      try
      {
        // No count check is needed here: the loop simply does not run when the provider has no
        // bars past start.
        for (int n = start; n < mProvider.Data.Count; n++)
        {
          var cur = mProvider.Data[n];
          double high = Convert.ToDouble(mHighField.GetFieldValue(cur));
          double low = Convert.ToDouble(mLowField.GetFieldValue(cur));
          double close = Convert.ToDouble(mCloseField.GetFieldValue(cur));
          // Widening high and low to the previous close covers gaps. For example, High 12, Low 10,
          // Close 11 after a close of 9 gives TR 12 - 9 = 3, BP 11 - 9 = 2 and SP 12 - 11 = 1.
          if (n > 0)
          {
            double prevclose = Convert.ToDouble(mCloseField.GetFieldValue(mProvider.Data[n - 1]));
            high = Math.Max(high, prevclose);
            low = Math.Min(low, prevclose);
          }
          // BP + SP always equals TR, since (close - low) + (high - close) = high - low.
          mData.AddDataPoint(new TRValue(cur.Time, high - low, close - low, high - close, n));
        }
      }
      catch (Exception e)
      {
        // Exceptions are traced and swallowed; points already added stay, and EndUpdate still
        // runs.
        Tracing.ErrorTrace("BarTR.Compute(), Computation failed. {0}", e);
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
