/*
 * Computes a running accumulation/distribution total from a bar provider's HIGH, LOW, CLOSE and
 * VOLUME fields and exposes it as a data provider. Each bar adds its close location value times
 * its volume, and every bar from index 0 gets an ACCDistValue point holding the running total.
 * Each point also keeps the total from before its own bar, which lets Update recompute the last
 * bar without starting over. ReCompute clears the series and rebuilds it from the first bar.
 * Points are written between BeginUpdate and EndUpdate, and the series' update event is passed on
 * as DataSourceUpdated.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;

namespace DALLEDEX.T4Chart.Studies.Computations
{
  /// <summary>
  /// Accumulation/Distribution, also known as AD Line is a cumulative total of the AD money flow 
  /// volume for each period. It uses the money flow volume to reflect trends. 
  /// AD Line measures the “flow of money” into or out of a security and is directly proportional to volume.
  /// </summary>
  internal class BarAccDist : IDataProvider
  {
    /// <summary>
    /// PrevACCDist is the running total before this bar's contribution and DataIndex is the
    /// provider bar index; together they are the resume state for Update.
    /// </summary>
    public class ACCDistValue : IDataPointValue
    {
      private readonly DateTime mTime;

      public readonly double ACCDist;
      public readonly double PrevACCDist;
      public readonly int DataIndex;
      public ACCDistValue(DateTime time, double accdist, double prevaccdist, int idx)
      {
        mTime = time;
        ACCDist = accdist;
        PrevACCDist = prevaccdist;
        DataIndex = idx;
      }

      public double Value
      {
        get { return ACCDist; }
      }

      public DateTime Time
      {
        get { return mTime; }
      }

      public override string ToString()
      {
        return string.Format(
          "AccDist: {0:MM/dd/yy HH:mm:ss} {1:N3}", mTime, ACCDist);
      }

      /// <summary>
      /// Returns the point itself through the interface; the class's Value property gives the total
      /// as a double.
      /// </summary>
      object IDataSourceValue.Value
      {
        get { return this; }
      }
    }

    private IDataProvider mProvider = null;
    private DataSeries mData = new DataSeries();
    private DataField mOpenField;
    private DataField mHighField;
    private DataField mLowField;
    private DataField mCloseField;
    private DataField mVolumeField;

    public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated; 

    public BarAccDist(IDataProvider provider)
    {
      mProvider = provider;

      mOpenField = provider.DataDefinition["OPEN"];
      mHighField = provider.DataDefinition["HIGH"];
      mLowField = provider.DataDefinition["LOW"];
      mCloseField = provider.DataDefinition["CLOSE"];
      mVolumeField = provider.DataDefinition["VOLUME"];

      mData.DataSourceUpdated +=
          (sender, e) => OnDataSourceUpdated(e);
    }

    /// <summary>
    /// Writes into storage supplied by the caller instead of the series created by the field
    /// initializer.
    /// </summary>
    public BarAccDist(IDataProvider provider, DataSeries storage)
    {      
      mProvider = provider;

      mOpenField = provider.DataDefinition["OPEN"];
      mHighField = provider.DataDefinition["HIGH"];
      mLowField = provider.DataDefinition["LOW"];
      mCloseField = provider.DataDefinition["CLOSE"];
      mVolumeField = provider.DataDefinition["VOLUME"];

      mData = storage;

      mData.DataSourceUpdated +=
          (sender, e) => OnDataSourceUpdated(e);
    }

    /// <summary>
    /// Handler exceptions are traced and not rethrown, so they do not reach the series update.
    /// </summary>
    private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
    {
      if (DataSourceUpdated != null)
      {
        try
        {
          DataSourceUpdated(this, e);
        }
        catch (Exception err)
        {
          Tracing.ErrorTrace("BarAccDist.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", err);
        }
      }
    }

    #region DataProvider
    private static readonly DataDefinition DataDef;
    static BarAccDist()
    {
      DataDef = new DataDefinition("ACCDIST", typeof(ACCDistValue));
      DataDef.AddDataField(new DataField<ACCDistValue, double>("ACCDIST", v => v.ACCDist, true, "", false, true));
    }

    public DataDefinition DataDefinition { get { return DataDef; } }
    public IDataSource Data { get { return mData; } }

    public void ReCompute()
    {
      mData.Clear();
      Compute(null);
    }
    /// <summary>
    /// With nothing stored this is a full computation; otherwise the last stored point is the
    /// resume point.
    /// </summary>
    public void Update()
    {
      if (mData.Count == 0)
      {
        Compute(null);
        return;
      }

      var lpt = mData.GetLastItem() as ACCDistValue;
      Compute(lpt);
    }
    public void Reset()
    {
      mData.Clear();
    }
    private void Compute(ACCDistValue startpt)
    {
      // Only an empty provider is skipped; there is no warm-up, so a single bar already yields a
      // point.
      if (mProvider.Data.Count == 0) return;

      mData.BeginUpdate();
      try
      {
        int idx = 0;
        double prevADValue = 0;

        if (startpt != null)
        {
          // start computation from this data item
          idx = startpt.DataIndex;
          // The last stored bar is computed again from the total before it, using the provider's
          // current values for that bar.
          prevADValue = startpt.PrevACCDist;
        }

        for (int n = idx; n < mProvider.Data.Count; n++)
        {
          var dpv = mProvider.Data[n];

          double close = (double)mCloseField.GetFieldValue(dpv); //(Close-Low)-(High-Close)  
          double high = (double)mHighField.GetFieldValue(dpv);
          double low = (double)mLowField.GetFieldValue(dpv);
          double volume = Convert.ToDouble(mVolumeField.GetFieldValue(dpv));

          // CLV runs from -1 (close at the low) to 1 (close at the high). Example: high 10, low 6
          // and close 9 give (3 - 1) / 4 = 0.5, and a volume of 1000 adds 500 to the total.
          double clv = 0;

          // A bar with no range keeps a CLV of 0 and leaves the total unchanged.
          if (high != low) // avoid division by 0
          {
            clv = (close - low - (high - close)) / (high - low);
          }

          double ad = clv * volume;

          // The total before this bar is stored with the point so a later Update can restart from
          // it.
          var prevhlc = prevADValue;
          prevADValue += ad;
          mData.AddDataPoint(new ACCDistValue(dpv.Time, prevADValue, prevhlc, n));
        }
      }
      catch (Exception e)
      {
        // Failures are traced; points already added stay in the series and EndUpdate still runs.
        Tracing.ErrorTrace("BarAccDist.Compute(), Computation failed. {0}", e);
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
    #endregion
  }
}
