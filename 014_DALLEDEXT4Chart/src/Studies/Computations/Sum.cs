/*
 * Keeps a rolling sum of one field over the last mPeriods items of a provider and stores a
 * SumValue from index mPeriods - 1 onward. The sum is updated in place by adding the new value and
 * subtracting the one that leaves the window. Update resumes at the last stored point by reloading
 * the sum stored just before it. Changes to the internal series are re-raised as this object's
 * DataSourceUpdated event.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Studies.Computations
{
  class Sum : IDataProvider
  {
    private readonly int                                mPeriods;

    private static readonly DataDefinition              DataDef;

    private IDataProvider                               mProvider = null;
    private DataField                                   mField = null;
    private DataSeries                                  mData = new DataSeries();

    public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

    public DataDefinition         DataDefinition { get { return DataDef; } }
    public IDataSource            Data { get { return mData; } }

    public class SumValue : IDataPointValue
    {
      private readonly DateTime                         mTime;
      public readonly double                            Sum;
      public readonly int                               DataIndex;

      public SumValue(DateTime time, double sum, int idx)
      {
        mTime = time;
        Sum = sum;
        DataIndex = idx;
      }
      public double                                     Value { get { return Sum; } }
      public DateTime                                   Time { get { return mTime; } }
      object                                              IDataSourceValue.Value { get { return this; } }
    }
    public Sum(IDataProvider provider, DataField field, int periods)
    {
      // Only negative periods are rejected here. With zero periods every item is added and
      // subtracted at once, so each stored sum is 0.
      if (periods < 0)
      {
        throw new ArgumentException(String.Format("Sum computation minimum periods value is 1. {0} passed as parameter.", periods), "periods");
      }
      mProvider = provider;
      mField = field;
      mPeriods = periods;
      mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
    }
    /// <summary>
    /// The chained constructor already subscribed to the default series. The storage series
    /// assigned here is subscribed as well, so its updates are forwarded to DataSourceUpdated.
    /// </summary>
    public Sum(IDataProvider provider, DataField field, int periods, DataSeries storage) :
      this(provider, field, periods)
    {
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
          Tracing.ErrorTrace("SUM.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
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
      // Fewer than two stored points triggers a full rebuild, since resuming needs a stored point
      // before the last one.
      if (mData.Count < 2)
      {
        mData.Clear();
        Compute(null);
      }
      else
      {
        SumValue startpoint = mData.GetLastItem() as SumValue;
        Compute(startpoint);
      }
    }
    public void Reset()
    {
      mData.Clear();
    }

    private void Compute(SumValue startpt)
    {
      // With fewer items than the window nothing is computed, because no full window exists yet.
      if (mProvider.Data.Count < mPeriods) return;
      mData.BeginUpdate();
      try
      {
        // for each position in the data set, compute the running sum
        int i = 0;
        double sum = 0d;

        // if we have a starting data point, then advance to that data
        if (startpt != null)
        {
          // Restarts at the last stored index with the sum from the point before it, so that index
          // is recomputed against the right base.
          i = startpt.DataIndex;
          SumValue prevsma = (mData.GetPreceedingItem(startpt.Time)) as SumValue;
          sum = prevsma.Sum;
        }
        for (; i < mProvider.Data.Count; i++)
        {
          IDataSourceValue ds = mProvider.Data[i];
          double dsval = (double)mField.GetFieldValue(ds);

          // Once the window is full, the outgoing value is swapped for the incoming one. Example
          // with 3 periods and values 1, 2, 3, 4: sums 1, 3, 6, then 6 + 4 - 1 = 9.
          if (i > mPeriods - 1)
          {
            IDataSourceValue prevds = mProvider.Data[i - mPeriods];
            double prevdsval = (double)mField.GetFieldValue(prevds);
            sum = sum + dsval - prevdsval;
          }
          else
          {
            sum += dsval;
          }

          // Points are stored only once a full window has been summed, so output starts at index
          // mPeriods - 1.
          if (i >= mPeriods - 1)
          {
            mData.AddDataPoint(new SumValue(ds.Time, sum, i));
          }
        }
      }
      catch (Exception e)
      {
        Tracing.ErrorTrace("Sum.Compute(), Computation failed. {0}", e);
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
    /// <summary>
    /// Builds the shared definition once, exposing the running sum as the single data field.
    /// </summary>
    static Sum()
    {
      DataDef = new DataDefinition("Sum", typeof(SumValue));
      DataDef.AddDataField(new DataField<SumValue, double>("SUM", (v) => v.Sum, true, "", false, true));
    }
  }
}
