/*
 * Computes RSI points from the provider's closes into a DataSeries, either its own or one the
 * caller supplies, and re-raises that series' update event to the study's listeners. Unlike a
 * study that re-sums every window, it carries state from point to point. Each RSIValue keeps its
 * smoothed averages, and Update resumes from the point before the last one instead of summing
 * again. ReCompute clears and seeds from bar 0, and Reset only clears.
 */
using System;
using System.Collections;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Scripting;

namespace DALLEDEX.T4Chart.Studies.Computations
{
  /// <summary>
  /// Wilder's relative strength index of the closes: the first average gain and loss are the
  /// plain means of the first Periods changes, later ones are smoothed as
  /// ((Periods - 1) * previous + current) / Periods; RSI = 100 - 100 / (1 + gain / loss), and 100
  /// when there was no loss. The first value stands at bar Periods.
  /// </summary>
  internal class BarRSI : IComputation
  {
    /// <summary>
    /// AvgGain and AvgLoss are stored so a later Update can continue the smoothing from this point.
    /// </summary>
    public class RSIValue : IDataPointValue
    {
      private readonly DateTime mTime;

      public readonly double RSI;
      public readonly double AvgGain;
      public readonly double AvgLoss;
      public readonly int DataIndex;

      public RSIValue(DateTime time, double rsi, double avggain, double avgloss, int idx)
      {
        mTime = time;
        RSI = rsi;
        AvgGain = avggain;
        AvgLoss = avgloss;
        DataIndex = idx;
      }

      public double Value { get { return RSI; } }

      public DateTime Time { get { return mTime; } }

      object IDataSourceValue.Value { get { return this; } }
    }

    public static readonly DataDefinition DataDef;

    static BarRSI()
    {
      DataDef = new DataDefinition("RSI", typeof(RSIValue));
      DataDef.AddDataField(new DataField<RSIValue, double>("RSI", v => v.RSI, true, "{0:N2}", false, true));
    }

    private readonly IDataProvider mProvider;
    private readonly int mPeriods;
    private readonly DataSeries mData = new DataSeries();
    private readonly DataField mCloseField;

    public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

    public BarRSI(IDataProvider provider, int periods) : this(provider, periods, new DataSeries())
    {
    }

    /// <summary>
    /// The script's RSI(periods): the periods are read at the first bar.
    /// </summary>
    public BarRSI(IDataProvider provider, NumValueRef periods)
      : this(provider, periods != null ? periods.GetIntValue(0).GetValueOrDefault() : 0)
    {
    }

    /// <summary>
    /// The caller's storage replaces the series created by the field initializer, and the update
    /// handler is attached to that storage. A null or missing script value reaches here as 0 and is
    /// refused.
    /// </summary>
    public BarRSI(IDataProvider provider, int periods, DataSeries storage)
    {
      if (periods < 1)
      {
        throw new ArgumentException(
          string.Format("RSI computation minimum periods value is 1. {0} passed as parameter.", periods), "periods");
      }

      mProvider = provider;
      mPeriods = periods;
      mCloseField = provider.DataDefinition["CLOSE"];
      mData = storage;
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
        Tracing.ErrorTrace("BarRSI.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", err);
      }
    }

    public DataDefinition DataDefinition { get { return DataDef; } }
    public IDataSource Data { get { return mData; } }

    public void ReCompute()
    {
      mData.Clear();
      Compute(null);
    }

    public void Update()
    {
      Compute(mData.Count > 0 ? mData.GetLastItem() as RSIValue : null);
    }

    public void Reset()
    {
      mData.Clear();
    }

    private double Close(int n)
    {
      return Convert.ToDouble(mCloseField.GetFieldValue(mProvider.Data[n]));
    }

    private static double Rsi(double gain, double loss)
    {
      // No loss gives 100, even when there was no gain either.
      return loss == 0 ? 100.0 : 100.0 - 100.0 / (1.0 + gain / loss);
    }

    private void Compute(RSIValue last)
    {
      // Periods changes need Periods + 1 closes, so with fewer bars nothing is computed.
      if (mProvider.Data.Count <= mPeriods) return;

      mData.BeginUpdate();
      try
      {
        double gain = 0, loss = 0;
        int start;
        // the last point is computed again from the one before it (its bar may have changed)
        var prev = last != null ? mData.GetPreceedingItem(last.Time) as RSIValue : null;
        // Without a point before the last one, the averages are seeded from scratch below.
        if (prev != null)
        {
          gain = prev.AvgGain;
          loss = prev.AvgLoss;
          start = prev.DataIndex + 1;
        }
        else
        {
          // Seed example: with Periods 3 and closes 10, 11, 10.5, 12, the changes +1, -0.5 and
          // +1.5 give gain 2.5 / 3 ≈ 0.833 and loss 0.5 / 3 ≈ 0.167, so RSI = 100 - 100 / (1 + 5)
          // ≈ 83.33. A zero change adds to neither sum.
          for (int i = 1; i <= mPeriods; i++)
          {
            double change = Close(i) - Close(i - 1);
            if (change > 0) gain += change; else loss -= change;
          }
          gain /= mPeriods;
          loss /= mPeriods;
          mData.AddDataPoint(new RSIValue(mProvider.Data[mPeriods].Time, Rsi(gain, loss), gain, loss, mPeriods));
          start = mPeriods + 1;
        }

        for (int n = start; n < mProvider.Data.Count; n++)
        {
          double change = Close(n) - Close(n - 1);
          // Continuing the example, a next close of 11.5 (a change of -0.5) gives gain (0.833 * 2
          // + 0) / 3 ≈ 0.556 and loss (0.167 * 2 + 0.5) / 3 ≈ 0.278, so RSI = 100 - 100 / 3 ≈
          // 66.67.
          gain = (gain * (mPeriods - 1) + Math.Max(change, 0)) / mPeriods;
          loss = (loss * (mPeriods - 1) + Math.Max(-change, 0)) / mPeriods;
          mData.AddDataPoint(new RSIValue(mProvider.Data[n].Time, Rsi(gain, loss), gain, loss, n));
        }
      }
      catch (Exception e)
      {
        // Exceptions are traced and swallowed, and points already added stay.
        Tracing.ErrorTrace("BarRSI.Compute(), Computation failed. {0}", e);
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
