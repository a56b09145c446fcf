/*
 * Computes the percentage rate of change of a chosen bar price against the bar a given number of
 * bars earlier, storing one ROCValue per bar in a DataSeries whose updates are re-raised as
 * DataSourceUpdated. The look-back comes from a NumValueRef queried with each bar index, so it can
 * differ from bar to bar; the int constructors wrap a fixed count in NumValue. ReCompute rebuilds
 * from scratch, Update resumes at the last stored point's bar, and Reset only clears; the first
 * two go through Compute.
 */
using System;
using System.Collections.Generic;
using System.Collections;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Scripting;

namespace DALLEDEX.T4Chart.Studies.Computations
{
	/// <summary>
	/// Rate of change computation for financial bar data series (applicable only to bar series).
	/// </summary>
    internal class BarRateOfChange : IComputation, IDataProvider
    {
        /// <summary>
        /// One result: ROC in percent, plus the source bar index that Update resumes from.
        /// </summary>
        public class ROCValue : IDataPointValue
        {
            private readonly DateTime mTime;
            public readonly double ROC;
            public readonly int DataIndex;

            public ROCValue(DateTime time, double roc, int idx)
            {
                this.mTime = time;
                this.ROC = roc;
                this.DataIndex = idx;
            }

            public double Value { get { return ROC; } }                        
            public DateTime Time { get { return mTime; } }
            object IDataSourceValue.Value { get { return this; } }
        }

        private IDataProvider mProvider = null;        
        private MAPriceType mPriceType;
        /// <summary>
        /// Queried with a bar index; a null or 0 result skips that bar.
        /// </summary>
        private NumValueRef mPeriods;
        private DataSeries mData;
        private DataField mOpenField;
        private DataField mHighField;
        private DataField mLowField;
        private DataField mCloseField;        

        public static readonly DataDefinition DataDef;

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        public DataDefinition DataDefinition { get { return DataDef; } }
        public IDataSource Data { get { return mData; } }

        public BarRateOfChange(IDataProvider provider, MAPriceType pricetype, int periods)
            : this(provider, pricetype, periods, new DataSeries())
        {
        }

		public BarRateOfChange(IDataProvider provider, MAPriceType pricetype, NumValueRef periods)
			: this(provider, pricetype, periods, new DataSeries())
		{
		}

        /// <summary>
        /// Only this int form rejects periods below 1; the NumValueRef forms take the value as
        /// given.
        /// </summary>
        public BarRateOfChange(IDataProvider provider, MAPriceType pricetype, int periods, DataSeries storage)
        {
            if (periods < 1) throw new ArgumentException(string.Format("ROC computation minimum periods value is 1. {0} passed as parameter.", periods), "periods");

            mProvider = provider;
            mPriceType = pricetype;
            mPeriods = new NumValue(periods);
            mOpenField = provider.DataDefinition["OPEN"];
            mHighField = provider.DataDefinition["HIGH"];
            mLowField = provider.DataDefinition["LOW"];
            mCloseField = provider.DataDefinition["CLOSE"];
            mData = storage;
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

		public BarRateOfChange(IDataProvider provider, MAPriceType pricetype, NumValueRef periods, DataSeries storage)
		{
			mProvider = provider;
			mPriceType = pricetype;
			mPeriods = periods;
			mOpenField = provider.DataDefinition["OPEN"];
			mHighField = provider.DataDefinition["HIGH"];
			mLowField = provider.DataDefinition["LOW"];
			mCloseField = provider.DataDefinition["CLOSE"];
			mData = storage;
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("BarRateOfChange.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        public void ReCompute()
        {
            mData.Clear();
            Compute(null);
        }

        /// <summary>
        /// Unlike BarMovingAverage, there is no trimming against a base data point: the last stored
        /// point's bar is recomputed and the loop continues to the end.
        /// </summary>
        public void Update()
        {
            if (mData.Count == 0) Compute(null);
            else
            {
                ROCValue startPt = mData.GetLastItem() as ROCValue;
                Compute(startPt);
            }
        }

        public void Reset()
        {
            mData.Clear();
        }

        private void Compute(ROCValue startpt)
        {
            // The look-back at bar 0 acts as the minimum bar count; a null value, or fewer bars
            // than it, leaves the series untouched.
            int? minPeriods = mPeriods.GetIntValue(0);
            if (!minPeriods.HasValue || mProvider.Data.Count < minPeriods.Value) return;

            mData.BeginUpdate();
            try
            {
                // A full run starts at that look-back, the first index with a bar that far back
                // while the period stays constant; 5 periods start at bar 5.
                int i = mPeriods.GetIntValue(0) ?? 0;
                if (startpt != null) i = startpt.DataIndex;
                for (; i < mProvider.Data.Count; i++)
                {
                    int periods = mPeriods.GetIntValue(i) ?? 0;
                    if (periods == 0) continue;

                    IDataSourceValue v = mProvider.Data[i];
                    // A period larger than i has no earlier bar, so that bar is skipped.
                    if (periods > i) continue;
                    IDataSourceValue pv = mProvider.Data[i - periods];
                    double p = GetBarPrice(v);
                    double pp = GetBarPrice(pv);
                                        
                    // Price 110 against 100 gives 10.0. A zero earlier price gives infinity or NaN
                    // under double arithmetic rather than an exception.
                    double roc = 100.0d * ((p - pp) / pp);
                    mData.AddDataPoint(new ROCValue(v.Time, roc, i));
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("BarRateOfChange.Compute(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Same price selection as BarMovingAverage: CLOSE unless another listed price type is
        /// chosen.
        /// </summary>
        private double GetBarPrice(IDataSourceValue bar)
        {
            double close = (Double)mCloseField.GetFieldValue(bar);
            double price = close;
            switch (mPriceType)
            {
                case MAPriceType.Opening: price = (Double)mOpenField.GetFieldValue(bar); break;
                case MAPriceType.High: price = (Double)mHighField.GetFieldValue(bar); break;
                case MAPriceType.Low: price = (Double)mLowField.GetFieldValue(bar); break;
                case MAPriceType.Closing: price = close; break;
                case MAPriceType.Average: price = (((Double)mHighField.GetFieldValue(bar)) + ((Double)mLowField.GetFieldValue(bar))) / 2.0d; break;
                case MAPriceType.Typical: price = (((Double)mHighField.GetFieldValue(bar)) + ((Double)mLowField.GetFieldValue(bar)) + close) / 3.0d; break;
                case MAPriceType.Weighted: price = (((Double)mHighField.GetFieldValue(bar)) + ((Double)mLowField.GetFieldValue(bar)) +
                    close + close) / 4.0d; break;
            }
            return price;
        }

        public IEnumerator GetEnumerator()
        {
            return mData.GetEnumerator();
        }

        /// <summary>
        /// Shared definition named BarROC, with the single ROC field read from each ROCValue.
        /// </summary>
        static BarRateOfChange()
        {
            DataDef = new DataDefinition("BarROC", typeof(ROCValue));

            DataDef.AddDataField(new DataField<ROCValue, double>("ROC", (v) => v.ROC,
                true, "", false, true));
        }
    }
    
}
