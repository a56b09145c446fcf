/*
 * Turns a bar provider's closes into a +1 or -1 direction series, one RValue per bar from the
 * second bar on. Each value records its bar index so Update can restart at the last stored index
 * instead of rebuilding. Changes to the internal series are re-raised as this object's
 * DataSourceUpdated event.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Studies.Computations
{
  class R : IDataProvider
  {
    public static readonly DataDefinition               DataDef;

    private IDataProvider                               mProvider1 = null;
    private DataField                                   mField1 = null;
    private DataSeries                                  mData = new DataSeries();

    public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

    public DataDefinition         DataDefinition { get { return DataDef; } }
    public IDataSource            Data { get { return mData; } }

    public class RValue : IDataPointValue
    {
      private readonly DateTime                         mTime;
      public readonly double                            R;
      public readonly int                               DataIndex;

      public RValue(DateTime time, double diff, int index)
      {
        mTime = time;
        R = diff;
        this.DataIndex = index;
      }
      public double                                     Value { get { return R; } }
      public DateTime                                   Time { get { return mTime; } }
      object                                              IDataSourceValue.Value { get { return this; } }
    }
    public R(IDataProvider provider1, DataField field1)
    {
      mProvider1 = provider1;
      mField1 = field1;
      mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
    }
    public R(IDataProvider provider1, DataField field1, DataSeries storage)
    {
      mProvider1 = provider1;
      mField1 = field1;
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
          Tracing.ErrorTrace("R.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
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
      // Only an empty series is rebuilt; otherwise computation restarts at the last stored point's
      // index, so that bar is evaluated again.
      if (mData.Count == 0)
      {
        mData.Clear();
        Compute(null);
      }
      else
      {
        RValue startpoint = mData.GetLastItem() as RValue;
        Compute(startpoint);
      }
    }
    public void Reset()
    {
      mData.Clear();
    }
    private void Compute(RValue startpt)
    {
      // At least two items are needed, since each step compares an item with the one before it.
      if (mProvider1.Data.Count < 2) return;
      mData.BeginUpdate();
      try
      {
        int i = 1;

        // if we have a starting data point, then advance to that data
        if (startpt != null)
        {
          i = startpt.DataIndex;
        }
        for (; i < mProvider1.Data.Count; i++)
        {
          // Items that are not IBarDataPoint give null here, and reading Close then throws; the
          // catch below traces it.
          IBarDataPoint bd1 = mProvider1.Data[i] as IBarDataPoint;
          IBarDataPoint bd2 = mProvider1.Data[i - 1] as IBarDataPoint;

          // Equal closes count as -1. Closes 5, 6, 6 give +1 at index 1 and -1 at index 2.
          double r = bd1.Close > bd2.Close ? +1 : -1;
          mData.AddDataPoint(new RValue(bd1.Time, r, i));
        }
      }
      catch (Exception e)
      {
        Tracing.ErrorTrace("R.Compute(), Computation failed. {0}", e);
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
    static R()
    {
      DataDef = new DataDefinition("R", typeof(RValue));
      DataDef.AddDataField(new DataField<RValue, double>("R", (v) => v.R, true, "{0:N0}", false, true));
    }
  }
}
