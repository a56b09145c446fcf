/*
 * Computes an average true range series from a bar provider's HIGH, LOW and CLOSE fields and
 * exposes the result as another data provider. Compute writes ATRValue points into a DataSeries
 * between BeginUpdate and EndUpdate. ReCompute clears the series and rebuilds it from the first
 * bar, while Update resumes from the last stored point using its DataIndex and the ATR stored
 * before it. Update notifications from the series are passed on as this provider's
 * DataSourceUpdated event. No point exists until the provider holds at least the configured number
 * of bars.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;

namespace DALLEDEX.T4Chart.Studies.Computations
{
  internal class BarATR : IDataProvider
  {
    /// <summary>
    /// One ATR point; DataIndex is the provider bar index it was computed from, which Update uses
    /// to know where to resume.
    /// </summary>
    public class ATRValue : IDataPointValue
    {
      private readonly DateTime mTime;

      public readonly double ATR;
      public readonly int DataIndex;
      public ATRValue(DateTime time, double atr, int idx)
      {
        mTime = time;
        ATR = atr;
        DataIndex = idx;
      }

      public double Value
      {
        get { return ATR; }
      }

      public DateTime Time
      {
        get { return mTime; }
      }

      /// <summary>
      /// Through the IDataSourceValue interface the whole point is returned, whereas the public
      /// Value property yields only the double ATR.
      /// </summary>
      object IDataSourceValue.Value
      {
        get { return this; }
      }
    }

    private IDataProvider mProvider = null;
    private int mPeriods;
    private DataSeries mData = new DataSeries();
    private DataField mOpenField;
    private DataField mHighField;
    private DataField mLowField;
    private DataField mCloseField;

    public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated; 

    /// <summary>
    /// Fields are looked up by name in the provider's definition, and Compute casts the HIGH, LOW
    /// and CLOSE values straight to double.
    /// </summary>
    public BarATR(IDataProvider provider, int periods)
    {
      if (periods < 2)
      {
        throw new ArgumentException(
          string.Format("Linear regression computation minimum periods value is 2. {0} passed as parameter.", periods), "periods");
      }

      mProvider = provider;
      mPeriods = periods;

      mOpenField = provider.DataDefinition["OPEN"];
      mHighField = provider.DataDefinition["HIGH"];
      mLowField = provider.DataDefinition["LOW"];
      mCloseField = provider.DataDefinition["CLOSE"];

      // Passes the series' own update notifications on as this provider's event.
      mData.DataSourceUpdated +=
          (sender, e) => OnDataSourceUpdated(e);
    }

    /// <summary>
    /// Works like the other constructor but writes into storage supplied by the caller, replacing
    /// the series created by the field initializer; the event subscription is made on that storage.
    /// </summary>
    public BarATR(IDataProvider provider, int periods, DataSeries storage)
    {
      if (periods < 2)
      {
        throw new ArgumentException(
          string.Format("Linear regression computation minimum periods value is 2. {0} passed as parameter.", periods), "periods");
      }

      mProvider = provider;
      mPeriods = periods;

      mOpenField = provider.DataDefinition["OPEN"];
      mHighField = provider.DataDefinition["HIGH"];
      mLowField = provider.DataDefinition["LOW"];
      mCloseField = provider.DataDefinition["CLOSE"];

      mData = storage;

      mData.DataSourceUpdated +=
          (sender, e) => OnDataSourceUpdated(e);
    }

    /// <summary>
    /// Exceptions thrown by subscribers are caught and traced, so a failing handler does not
    /// propagate into the series update that raised the event.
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
          Tracing.ErrorTrace("BarATR.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", err);
        }
      }
    }

    
    #region DataProvider Implementation
    private static readonly DataDefinition DataDef;
    static BarATR()
    {
      DataDef = new DataDefinition("ATR", typeof(ATRValue));
      DataDef.AddDataField(new DataField<ATRValue, double>("ATR", v => v.ATR, true, "", true, true));
    }

    public DataDefinition DataDefinition { get { return DataDef; } }
    public IDataSource Data { get { return mData; } }

    public void ReCompute()
    {
      mData.Clear();
      Compute(null);
    }
    /// <summary>
    /// With nothing stored this is a full computation; otherwise the last stored point becomes the
    /// resume point.
    /// </summary>
    public void Update()
    {
      if (mData.Count == 0)
      {
        Compute(null);
        return;
      }

      var lpt = mData.GetLastItem() as ATRValue;
      Compute(lpt);
    }
    public void Reset()
    {
      mData.Clear();
    }
    
    private void Compute(ATRValue startpt)
    {
      // With fewer bars than periods the first ATR cannot be formed, so nothing is written.
      if (mProvider.Data.Count < mPeriods) return;

      mData.BeginUpdate();
      try
      {
        int idx = 0;
        double prevATR = 0;

        if (startpt != null)
        {
          // retrieve previous ATR value
          var pt = mData.GetPreceedingItem(startpt.Time) as ATRValue;
          // Resuming needs the ATR before the last stored point as the smoothing seed, and the
          // last bar is then computed again from that seed. If only one point is stored it has no
          // predecessor, so idx stays 0 and the loop runs from the first bar.
          if (pt != null)
          {
            // start computation from the startpoint
            // provided there is a preceeding value
            idx = startpt.DataIndex;
            prevATR = pt.ATR;
          }
        }
               
        for (int n = idx; n < mProvider.Data.Count; n++)
        {
          // The first ATR is a plain mean of the first N true ranges. Bar 0 has no previous close,
          // so its TR is only High minus Low. With 3 periods and TRs of 2, 3 and 4, the sum is 9
          // and the ATR stored at index 2 is 3. Bars below index N-1 fall through both branches
          // and get no point.
          if (n == mPeriods - 1)
          {
            // build sum of TRs
            var dpv0 = mProvider.Data[0];
            double sum = ((double)mHighField.GetFieldValue(dpv0) - (double)mLowField.GetFieldValue(dpv0));
            for (int i = 1; i < mPeriods; i++)
            {
              var curDpv = mProvider.Data[i];
              var prevDpv = mProvider.Data[i - 1];
              // First TR formula = High - Low
              // Second TR formula = Abs(High - previous Close)
              // Third TR formula = Abs(Low - previous Close)
              
              double v0 = (double)mHighField.GetFieldValue(curDpv) - (double)mLowField.GetFieldValue(curDpv);
              double v1 = Math.Abs((double)mHighField.GetFieldValue(curDpv) - (double)mCloseField.GetFieldValue(prevDpv));
              double v2 = Math.Abs((double)mLowField.GetFieldValue(curDpv) - (double)mCloseField.GetFieldValue(prevDpv));

              var v = Math.Max(v0, v1);
              v = Math.Max(v, v2);
              
              sum += v;
            }

            // first ATR equals sum of TRs divided by N
            double atr = sum / mPeriods;

            mData.AddDataPoint(new ATRValue(mProvider.Data[n].Time, atr, n));
            prevATR = atr;
          }
          else
          {
            // Example with 3 periods: a previous ATR of 3 and a current TR of 6 give (3 * 2 + 6) /
            // 3 = 4, which becomes the seed for the next bar.
            if (n >= mPeriods)
            {
              // subsequent ATR formula = ((N - 1) * previous ATR + the current TR) / N
              var curDpv = mProvider.Data[n];
              var prevDpv = mProvider.Data[n - 1];

              double currTR = 0;
              double v0 = (double)mHighField.GetFieldValue(curDpv) - (double)mLowField.GetFieldValue(curDpv);
              double v1 = Math.Abs((double)mHighField.GetFieldValue(curDpv) - (double)mCloseField.GetFieldValue(prevDpv));
              double v2 = Math.Abs((double)mLowField.GetFieldValue(curDpv) - (double)mCloseField.GetFieldValue(prevDpv));
              currTR = Math.Max(v0, v1);
              currTR = Math.Max(currTR, v2);

              double atr = (prevATR * (mPeriods - 1) + currTR) / mPeriods;
              
              mData.AddDataPoint(new ATRValue(curDpv.Time, atr, n));
              prevATR = atr;
            }
          }
        }
      }
      catch (Exception e)
      {
        // Errors are traced rather than thrown, so points added before the failure stay in the
        // series.
        Tracing.ErrorTrace("BarATR.ComputeStudy(), Computation failed. {0}", e);
      }
      finally
      {
        // EndUpdate runs even after a failure, so the BeginUpdate above is always paired.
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
