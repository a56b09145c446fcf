/*
 * Computes one money flow point per bar from the provider's high, low, close and volume fields.
 * The points go into the study's own DataSeries, whose update event is re-raised to the study's
 * listeners. ReCompute clears and starts at bar Periods, Update restarts at the last stored bar so
 * that bar is computed again, and Reset only clears. Each point re-sums its whole window, so no
 * running state carries between points.
 */
using System;
using System.Collections;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;

namespace DALLEDEX.T4Chart.Studies.Computations
{
  /// <summary>
  /// Money flow index: the typical price (High + Low + Close) / 3 times the volume is the bar's
  /// money flow, positive when the typical price rose from the bar before, negative when it fell;
  /// MFI = 100 - 100 / (1 + positive sum / negative sum) over the last Periods bars, 100 when
  /// there was no negative flow. The first value stands at bar Periods.
  /// </summary>
  internal class BarMFI : IComputation
  {
    /// <summary>
    /// DataIndex is the bar's position in the provider's data; Update resumes from it.
    /// </summary>
    public class MFIValue : IDataPointValue
    {
      private readonly DateTime mTime;

      public readonly double MFI;
      public readonly int DataIndex;

      public MFIValue(DateTime time, double mfi, int idx)
      {
        mTime = time;
        MFI = mfi;
        DataIndex = idx;
      }

      public double Value { get { return MFI; } }

      public DateTime Time { get { return mTime; } }

      object IDataSourceValue.Value { get { return this; } }
    }

    public static readonly DataDefinition DataDef;

    static BarMFI()
    {
      DataDef = new DataDefinition("MFI", typeof(MFIValue));
      DataDef.AddDataField(new DataField<MFIValue, double>("MFI", v => v.MFI, true, "{0:N2}", false, true));
    }

    private readonly IDataProvider mProvider;
    private readonly int mPeriods;
    private readonly DataSeries mData = new DataSeries();
    private readonly DataField mHighField;
    private readonly DataField mLowField;
    private readonly DataField mCloseField;
    private readonly DataField mVolumeField;

    public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

    public BarMFI(IDataProvider provider, int periods)
    {
      if (periods < 1)
      {
        throw new ArgumentException(
          string.Format("MFI computation minimum periods value is 1. {0} passed as parameter.", periods), "periods");
      }

      mProvider = provider;
      mPeriods = periods;
      mHighField = provider.DataDefinition["HIGH"];
      mLowField = provider.DataDefinition["LOW"];
      mCloseField = provider.DataDefinition["CLOSE"];
      mVolumeField = provider.DataDefinition["VOLUME"];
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
        Tracing.ErrorTrace("BarMFI.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", err);
      }
    }

    public DataDefinition DataDefinition { get { return DataDef; } }
    public IDataSource Data { get { return mData; } }

    public void ReCompute()
    {
      mData.Clear();
      // Starting at bar Periods keeps the window's earliest comparison at bar 0: with Periods 3,
      // the first point reads bars 1 to 3 and their previous bars 0 to 2.
      Compute(mPeriods);
    }

    public void Update()
    {
      // the last point is computed again: its bar may have changed since
      var last = mData.Count > 0 ? mData.GetLastItem() as MFIValue : null;
      Compute(last != null ? last.DataIndex : mPeriods);
    }

    public void Reset()
    {
      mData.Clear();
    }

    /// <summary>
    /// Typical price of bar n: High 12, Low 8, Close 10 gives 10.
    /// </summary>
    private double Typical(int n)
    {
      var pt = mProvider.Data[n];
      return (Convert.ToDouble(mHighField.GetFieldValue(pt)) + Convert.ToDouble(mLowField.GetFieldValue(pt)) +
              Convert.ToDouble(mCloseField.GetFieldValue(pt))) / 3.0;
    }

    private void Compute(int start)
    {
      mData.BeginUpdate();
      try
      {
        // There is no count check: with Periods or fewer bars the loop does not run and nothing is
        // added.
        for (int n = start; n < mProvider.Data.Count; n++)
        {
          double pos = 0, neg = 0;
          for (int i = n - mPeriods + 1; i <= n; i++)
          {
            double tp = Typical(i), prevtp = Typical(i - 1);
            // Flow uses the current bar's typical price and volume. A bar whose typical price
            // equals the previous one adds to neither sum.
            double flow = tp * Convert.ToDouble(mVolumeField.GetFieldValue(mProvider.Data[i]));
            if (tp > prevtp) pos += flow;
            else if (tp < prevtp) neg += flow;
          }
          // For a positive sum of 300 and a negative sum of 100, 100 - 100 / (1 + 3) = 75. A
          // window with no negative flow, even one with no flow at all, gives 100.
          double mfi = neg == 0 ? 100.0 : 100.0 - 100.0 / (1.0 + pos / neg);
          mData.AddDataPoint(new MFIValue(mProvider.Data[n].Time, mfi, n));
        }
      }
      catch (Exception e)
      {
        // Exceptions are traced, not rethrown, and points added before the failure stay.
        Tracing.ErrorTrace("BarMFI.Compute(), Computation failed. {0}", e);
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
