/*
 * Builds a series from two providers by pairing each point of the first with the point of the
 * second at the same time, then storing their plain, absolute or percent difference. Times present
 * only in the first provider produce no point, and times present only in the second are never
 * visited. ReCompute rebuilds from the first provider's first item, while Update restarts the walk
 * at the time of the last stored point. Storage notifications are re-raised with this provider as
 * sender.
 */
#pragma warning disable

using System;
using System.Data;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Generic;

using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;

namespace DALLEDEX.T4Chart.Studies.Computations
{
    internal class Difference : IDataProvider
    {
        /// <summary>
        /// Selects the formula in Compute; the default Difference is value1 minus value2.
        /// </summary>
        public enum DifferenceType
        {
            Difference = 0,
            AbsoluteValue = 1,
            PercentDifference = 2
        }
        /// <summary>
        /// Both fields are read as double, so each must return a double for its provider's points.
        /// </summary>
        private IDataProvider mProvider1 = null;
        private DataField mField1 = null;
        private IDataProvider mProvider2 = null;
        private DataField mField2 = null;
        private DifferenceType mDiffType;
        public static readonly DataDefinition DataDef;
        private DataSeries mData = new DataSeries();

        public Difference(IDataProvider provider1, DataField field1, IDataProvider provider2, DataField field2, DifferenceType difftype)
        {
            mProvider1 = provider1;
            mField1 = field1;
            mProvider2 = provider2;
            mField2 = field2;
            mDiffType = difftype;
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public Difference(IDataProvider provider1, DataField field1, IDataProvider provider2, DataField field2, DifferenceType difftype, DataSeries storage)
        {
            mProvider1 = provider1;
            mField1 = field1;
            mProvider2 = provider2;
            mField2 = field2;
            mDiffType = difftype;
            // The subscription follows the swap, so only the caller's series is forwarded.
            mData = storage;
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            // Raise the event to subscribers.
            if (DataSourceUpdated != null)
            {
                // A subscriber's exception is traced instead of propagating into the storage
                // series.
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("Difference.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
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
            if (mData.Count == 0)
            {
                mData.Clear();
                Compute(null);
            }
            else
            {
                var startpt = mData.GetLastItem() as DiffValue;
                Compute(startpt);
            }
        }

        public void Reset()
        {
            mData.Clear();
        }

        private void Compute(DiffValue startpt)
        {
            // Returns before BeginUpdate when either source is empty, so no begin/end pair is
            // opened.
            if (mProvider1.Data.Count == 0 || mProvider2.Data.Count == 0)
                return;

            mData.BeginUpdate();
            try
            {
                IDataSourceValue data1;
                if (startpt != null)
                    data1 = mProvider1.Data[startpt.Time];
                else
                    data1 = mProvider1.Data.GetFirstItem();
                while (data1 != null)
                {
                    // A time-keyed lookup; when the second provider has no point at this time, the
                    // first provider's point is skipped.
                    IDataSourceValue data2 = mProvider2.Data[data1.Time];
                    if (data2 != null)
                    {
                        double val1 = (double)mField1.GetFieldValue(data1);
                        double val2 = (double)mField2.GetFieldValue(data2);
                        // Example: 110 and 100 give 10 for Difference, 10 for AbsoluteValue and 10
                        // for PercentDifference; 90 and 100 give -10, 10 and -10.
                        double diff = val1 - val2;
                        if (mDiffType == DifferenceType.AbsoluteValue)
                            diff = Math.Abs(diff);
                        else if (mDiffType == DifferenceType.PercentDifference)
                            diff = 100 * ((val1 - val2) / val2);
                        mData.AddDataPoint(new DiffValue(data1.Time, diff));
                    }
                    // The walk advances by time through the first provider and ends when no next
                    // item exists.
                    data1 = mProvider1.Data.GetNextItem(data1.Time);
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("Difference.Compute(), Computation failed. {0}", e);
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

        #region Declarations

        public DataDefinition DataDefinition { get { return DataDef; } }

        public IDataSource Data { get { return mData; } }

        public class DiffValue : IDataPointValue, IDataPoint, IDataSourceValue
        {
            private readonly DateTime mTime;
            public readonly double Difference;

            public DiffValue(DateTime time, double diff)
            {
                mTime = time;
                Difference = diff;
            }

            public double Value { get { return Difference; } }
            public DateTime Time { get { return mTime; } }
            object IDataSourceValue.Value { get { return this; } }
        }

        #endregion

        #region Data Def

        static Difference()
        {
            DataDef = new DataDefinition("Difference", typeof(DiffValue));
            // Defines the single DIFF field, read from each DiffValue and formatted to three
            // decimals.
            DataDef.AddDataField(new DataField<DiffValue, double>("DIFF", (v) => v.Difference, true, "{0:N3}", false, true));
        }

        #endregion
    }
}
