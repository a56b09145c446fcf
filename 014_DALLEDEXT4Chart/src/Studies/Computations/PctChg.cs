/*
 * Computes the percentage change of one field between consecutive items of a provider's data and
 * stores one PctChgValue per item, starting at the second. Each value records its source index so
 * Update can resume at the last stored item, recomputing it from the provider item before it.
 * Changes to the internal series are re-raised as this object's DataSourceUpdated event.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Studies.Computations
{
  class PctChg : IDataProvider
  {
    public static readonly DataDefinition               DataDef;

    private IDataProvider                               mProvider = null;
    private DataField                                   mField = null;
    private DataSeries                                  mData = new DataSeries();

    public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

    public DataDefinition         DataDefinition { get { return DataDef; } }
    public IDataSource            Data { get { return mData; } }

    public class PctChgValue : IDataPointValue
    {
      private readonly DateTime                         mTime;
      public readonly double                            PctChg;
      public readonly int                               DataIndex;

      public PctChgValue(DateTime time, double pctchg, int idx)
      {
        mTime = time;
        PctChg = pctchg;
        DataIndex = idx;
      }
      public double                                     Value { get { return PctChg; } }
      public DateTime                                   Time { get { return mTime; } }
      object                                              IDataSourceValue.Value { get { return this; } }
    }
    /// <summary>
    /// The field must yield boxed doubles, since Compute unboxes each value with a cast to double.
    /// </summary>
    public PctChg(IDataProvider provider, DataField field)
    {
      mProvider = provider;
      mField = field;
      mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
    }
    public PctChg(IDataProvider provider, DataField field, DataSeries storage)
    {
      mProvider = provider;
      mField = field;
      mData = storage;
      mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
    }

    /// <summary>
    /// Re-raises the series event with this object as sender and traces any exception a subscriber
    /// throws.
    /// </summary>
    void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
    {
      if (DataSourceUpdated != null)
      {
        try
        {
          DataSourceUpdated(this, e);
        }
        catch (Exception ex)
        {
          Tracing.ErrorTrace("PctChg.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
        }
      }
    }
    public void ReCompute()
    {
      mData.Clear();
      Compute(null);
    }
    public void Update()
    {
      // Fewer than two stored points triggers a full rebuild; otherwise the last stored point is
      // recomputed and the rest follows.
      if (mData.Count < 2)
      {
        mData.Clear();
        Compute(null);
      }
      else
      {
        PctChgValue startpoint = mData.GetLastItem() as PctChgValue;
        Compute(startpoint);
      }
    }
    public void Reset()
    {
      mData.Clear();
    }

    private void Compute(PctChgValue startpt)
    {
      // An empty provider produces nothing; a single item also produces nothing, because the loop
      // starts at index 1.
      if (mProvider.Data.Count < 1) return;
      mData.BeginUpdate();
      try
      {
        // for each position in the data set, comput the PctChg
        int i = 1;
        double prev = 0d;

        // if we have a starting data point, then advance to that data
        if (startpt != null)
        {
          // Restarts at the last stored index and takes prev from the provider item that precedes
          // that point's time.
          i = startpt.DataIndex;
          IDataSourceValue prevdata = mProvider.Data.GetPreceedingItem(startpt.Time);
          // A field value that is not a boxed double throws InvalidCastException, which is caught
          // below and traced.
          prev = (double)mField.GetFieldValue(prevdata);
        }
        else
        {
          prev = (double)mField.GetFieldValue(mProvider.Data[0]);
          
        }
        for (; i < mProvider.Data.Count; i++)
        {
          IDataSourceValue ds = mProvider.Data[i];
          double curr = (double)mField.GetFieldValue(ds);
          // Example: prev 50 and curr 55 give 100 * 5 / 50 = 10. A zero prev yields infinity or
          // NaN under double arithmetic, not an exception.
          double pctchg = ((100d * (curr - prev)) / prev);
          mData.AddDataPoint(new PctChgValue(ds.Time, pctchg, i));
          prev = curr;
        }
      }
      catch (Exception e)
      {
        Tracing.ErrorTrace("PctChg.Compute(), Computation failed. {0}", e);
      }
      finally
      {
        mData.EndUpdate();
      }
    }
    public System.Collections.IEnumerator GetEnumerator()
    {
      return mData.GetEnumerator();
    }
    static PctChg()
    {
      DataDef = new DataDefinition("PctChg", typeof(PctChgValue));
      DataDef.AddDataField(new DataField<PctChgValue, double>("PCTCHG", (v) => v.PctChg, true, "{0:N3}", false, true));
    }
  }
}
