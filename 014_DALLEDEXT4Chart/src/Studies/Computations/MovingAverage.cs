/*
 * Builds a moving-average series from a source of values and exposes it as a data provider whose
 * points are MAValue records. A MovingAverage wraps its input as an IValueSource, keeps the chosen
 * MAType and period count, and writes results into a DataSeries, which is either its own or one
 * the caller passes in. ReCompute clears the series and fills it from the first source point.
 * Update resumes from the last stored point, whose DataIndex and Accum fields carry the state each
 * algorithm needs to continue. Updates to the series are raised again as this object's
 * DataSourceUpdated event.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Studies.Computations.Sources;
using DALLEDEX.T4Chart.Util;

namespace DALLEDEX.T4Chart.Studies.Computations
{
    /// <summary>
    /// Publishes MAValue points through IDataProvider, with one shared static DataDefinition for
    /// every instance.
    /// </summary>
    internal class MovingAverage : IDataProvider
    {
        public static readonly DataDefinition DataDef;

        #region IDataProvider
        public DataDefinition DataDefinition { get { return DataDef; } }
        public IDataSource Data { get { return mData; } }
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        #endregion

        #region class MAValue
        /// <summary>
        /// One output point, holding the average plus what is needed to resume computation at the
        /// same source index.
        /// </summary>
        public class MAValue : IDataPointValue, IDataSourceValue
        {
            private readonly DateTime mTime;

            public readonly double MA;
            /// <summary>
            /// What Accum holds depends on the algorithm: for SMA it is the window sum before the
            /// current value, for EMA, AMA and Wilder it is the previous average, for SMMA it is
            /// the running sum including the current value, for LSMA it is the regression's b, and
            /// for LWMA, TMA and HMA it is 0.
            /// </summary>
            public readonly double Accum; // for iterative computation
            public readonly int DataIndex; // Source data series 의 index. 
                                           // AddValue/Update 시 source series 기준 위치를 매칭시키기 위함

            public MAValue(DateTime time, double ma, double acc, int idx)
            {
                mTime = time;
                MA = ma;
                Accum = acc;
                DataIndex = idx;
            }

            public double Value { get { return MA; } }
            public DateTime Time { get { return mTime; } }
            /// <summary>
            /// Through IDataSourceValue the point returns itself rather than the MA number, and
            /// Update depends on stored items being MAValue objects when it casts the last item.
            /// </summary>
            object IDataSourceValue.Value { get { return this; } }
        };
        #endregion

        /// <summary>
        /// Input values, indexed by source position. Every Compute method reads it with mSrc[i] and
        /// mSrc.Count.
        /// </summary>
        IValueSource mSrc = null;
        MAType mMAType;
        int mPeriods;
        /// <summary>
        /// Output storage, replaced by the caller's DataSeries in the overloads that take a storage
        /// argument.
        /// </summary>
        DataSeries mData = new DataSeries();
        /// <summary>
        /// Extra per-type settings. Only ComputeAMA reads them, through the keys FastSCPeriods and
        /// SlowSCPeriods.
        /// </summary>
        Dictionary<string, object> mExConfig = new Dictionary<string, object>(); // EX configs
        /// <summary>
        /// Used only by HMA, where it holds the two child LWMA instances between Update calls.
        /// </summary>
        Object mState = null; // intermediate data for computation state

        static MovingAverage()
        {
            DataDef = new DataDefinition("MA", typeof(MAValue));
            // The one field reads MAValue.MA, so only the average is exposed as a field and the
            // Accum and DataIndex state is not.
            DataDef.AddDataField(new DataField<MAValue, double>("MA", v => v.MA, true, "", false, true));
        }

        /// <summary>
        /// A negative period count throws ArgumentException. Every overload then subscribes to the
        /// output series so that its updates come back out as this provider's event.
        /// </summary>
        public MovingAverage(IValueSource src, MAType matype, int periods)
        {
            if (periods < 0)
            {
                throw new ArgumentException(string.Format("MA computation minimum periods value is 1. {0} passed as parameter.",
                    periods),
                    "periods");
            }

            mSrc = src;
            mMAType = matype;
            mPeriods = periods;
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public MovingAverage(IValueSource src, MAType matype, int periods, DataSeries storage)
        {
            if (periods < 0)
            {
                throw new ArgumentException(string.Format("MA computation minimum periods value is 1. {0} passed as parameter.",
                    periods),
                    "periods");
            }

            mSrc = src;
            mMAType = matype;
            mPeriods = periods;
            mData = storage;
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Wraps the provider and the chosen field in a DataProviderValueSource, so the algorithms
        /// read plain values by index.
        /// </summary>
        public MovingAverage(IDataProvider provider, DataField field, MAType matype, int periods)
        {
            if (periods < 0)
            {
                throw new ArgumentException(string.Format("MA computation minimum periods value is 1. {0} passed as parameter.",
                    periods),
                    "periods");
            }

            mSrc = new DataProviderValueSource(provider, field);
            mMAType = matype;
            mPeriods = periods;

            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public MovingAverage(IDataProvider provider, DataField field, MAType matype, int periods, DataSeries storage)
        {
            if (periods < 0)
            {
                throw new ArgumentException(string.Format("MA computation minimum periods value is 1. {0} passed as parameter.",
                    periods),
                    "periods");
            }

            mSrc = new DataProviderValueSource(provider, field);
            mMAType = matype;
            mPeriods = periods;
            mData = storage;

            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public MovingAverage(IDataSource datasource, DataField field, MAType matype, int periods)
        {
            if (periods < 0)
            {
                throw new ArgumentException(string.Format("MA computation minimum periods value is 1. {0} passed as parameter.",
                    periods),
                    "periods");
            }

            mSrc = new DataProviderValueSource(datasource, field);
            mMAType = matype;
            mPeriods = periods;

            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public MovingAverage(IDataSource datasource, DataField field, MAType matype, int periods, DataSeries storage)
        {
            if (periods < 0)
            {
                throw new ArgumentException(string.Format("MA computation minimum periods value is 1. {0} passed as parameter.",
                    periods),
                    "periods");
            }

            mSrc = new DataProviderValueSource(datasource, field);
            mMAType = matype;
            mPeriods = periods;
            mData = storage;

            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }


        /// <summary>
        /// Copies the delegate to a local before the null check, so an unsubscribe between check
        /// and call cannot cause a null invoke. Exceptions from handlers are traced and swallowed,
        /// so they do not reach the series update.
        /// </summary>
        void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            var tmp = DataSourceUpdated;
            if (tmp != null)
            {
                try
                {
                    tmp(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("MovingAverage.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        public void SetExConfig(string key, object value)
        {
            this.mExConfig[key] = value;
        }

        /// <summary>
        /// Full rebuild: with a null start point every algorithm begins at source index 0, and HMA
        /// also creates new child averages.
        /// </summary>
        public void ReCompute()
        {
            mData.Clear();
            Compute(null);
        }

        /// <summary>
        /// Incremental path: the last stored point becomes the start point, so the loop starts
        /// again at that point's source index and carries on to the end of the source.
        /// </summary>
        public void Update()
        {
            if (mData.Count == 0)
            {
                Compute(null);
            }
            else
            {
                var lastda = mData.GetLastItem() as MAValue;

                Compute(lastda);
            }
        }

        /// <summary>
        /// Clears output only. Because Count becomes 0, the next Update computes from the
        /// beginning.
        /// </summary>
        public void Reset()
        {
            mData.Clear();
        }

        /// <summary>
        /// Dispatches on mMAType. An unknown type is traced and leaves the series unchanged.
        /// </summary>
        private void Compute(MAValue startpt)
        {
            switch (mMAType)
            {
                case MAType.SMA:  ComputeSMA(startpt); break;
                case MAType.EMA:  ComputeEMA(startpt); break;
                case MAType.SMMA: ComputeSMMA(startpt); break;
                case MAType.LWMA: ComputeLWMA(startpt); break;
                case MAType.TMA:  ComputeTMA(startpt); break;
                case MAType.WilderMA: ComputeWWMA(startpt); break;
                case MAType.LSMA: ComputeLSMA(startpt); break;
                case MAType.HMA: ComputeHMA(startpt); break;
                case MAType.Adaptive: ComputeAMA(startpt); break;
                default: Tracing.ErrorTrace("MovingAverage.Compute(), MAType.{0} is not implemented.", mMAType); break;
            }
        }

        private void ComputeSMA(MAValue startpt)
        {
            // With fewer source points than periods nothing is produced, even in IAccumable mode.
            if(mSrc.Count < mPeriods) { return; }

            // The finally block pairs EndUpdate with BeginUpdate even on an early return or an
            // exception. The other algorithms follow the same pattern.
            mData.BeginUpdate();
            try
            {
                int startidx = 0;
                double accum = 0;
                if(startpt != null)
                {
                    // A resume recomputes the point at DataIndex, so the stored Accum is the sum
                    // before that point's value. With periods 3 and values 1,2,3,4, the point at
                    // index 3 stores 5 (2+3), and adding 4 again gives 9/3 = 3.
                    startidx = startpt.DataIndex;
                    accum = startpt.Accum;
                }

                for(int i = startidx; i < mSrc.Count; ++i)
                {
                    var srcdp = mSrc[i];
                    if (srcdp != null)
                    {
                        // 이전 값을 빼지 않고 계속 누적하다가
                        // mPeriods 만큼 누적한 시점에서부터 이전 값을 뺀다

                        accum += srcdp.Value;

                        // Accumulable sources restart the sum whenever AccIndex is 0 and emit a
                        // point for every value, dividing by the number of values so far up to
                        // periods. With periods 3 and AccIndex 0..3 over values 1,2,3,4, this
                        // gives 1, 1.5, 2, 3.
                        if (srcdp is IAccumable)
                        {
                            int datacount = ((IAccumable)srcdp).AccIndex;
                            if(datacount == 0)
                            {
                                accum = srcdp.Value;
                            }
                            double val = accum / Math.Min(datacount + 1, mPeriods);

                            mData.AddDataPoint(new MAValue(srcdp.Time, val, accum - srcdp.Value, i));

                            if(datacount >= mPeriods - 1)
                            {
                                // 누적하는 mPeriods 수로 나누었을 때에만 subtract
                                var srcdp2 = mSrc[i - mPeriods + 1];
                                accum -= srcdp2.Value;
                            }
                        }
                        else
                        {
                            // Plain sources emit only once a full window exists, then drop the
                            // oldest value so that accum keeps periods-1 values for the next step.
                            if (i >= mPeriods - 1)
                            {
                                double val = accum / mPeriods;

                                mData.AddDataPoint(new MAValue(srcdp.Time, val, accum - srcdp.Value, i));

                                var srcdp2 = mSrc[i - mPeriods + 1];
                                accum -= srcdp2.Value;
                            }
                        }
                    }
                    else
                    {
                        // A null source value stops the whole computation, and points added before
                        // it remain in the series.
                        Tracing.ErrorTrace("MovingAverage.ComputeSMA(), DataSourceValue is not valid i: {0}, mProvider.Count: {1} (check that XXXValue value class in the study implements IDataSourceValue.",
                            i, mSrc.Count);
                        return;
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("MovingAverage.ComputeSMA(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        private void ComputeEMA(MAValue startpt)
        {
            mData.BeginUpdate();
            try
            {
                // Smoothing factor 2/(n+1). With n 3 it is 0.5.
                double alpha = 2.0d / (mPeriods + 1.0d);

                int startidx = 0;
                double accum = 0;

                if (startpt != null)
                {
                    startidx = startpt.DataIndex;
                    accum = startpt.Accum;
                }

                for (int i = startidx; i < mSrc.Count; i++)
                {
                    var srcdp = mSrc[i];

                    if (srcdp != null)
                    {
                        // The first EMA value is seeded with the simple average of source indexes
                        // 0..n-1, whatever startidx is. With fewer than n source points no point
                        // is emitted, since there is no count guard.
                        if (i == mPeriods - 1)
                        {
                            //for가 시작되는 곳부터 기간만큼의 eachCloseSUM값을 구해 SMA를 구하기 시작한다
                            double eachCloseSUM = 0;
                            for (int j = 0; j < mPeriods; j++)
                            {
                                var srcdp2 = mSrc[j];
                                double value = srcdp2.Value;
                                eachCloseSUM += value;
                            }
                            double val = eachCloseSUM / mPeriods;

                            mData.AddDataPoint(new MAValue(srcdp.Time, val, accum, i));

                            accum = val;
                        }

                        if (i > mPeriods - 1)
                        {
                            // EMA step: with alpha 0.5, a seed of 2 and a next value of 5, the
                            // result is (5-2)*0.5+2 = 3.5. Accum stores the previous EMA, so a
                            // resume at this index repeats the same step.
                            double val = (srcdp.Value - accum) * alpha + accum;

                            mData.AddDataPoint(new MAValue(srcdp.Time, val, accum, i));

                            accum = val;
                        }
                    }
                    else
                    {
                        Tracing.ErrorTrace("MovingAverage.ComputeEMA(), DataSourceValue is not valid i: {0}, mProvider.Count: {1} (check that XXXValue value class in the study implements IDataSourceValue.",
                            i, mSrc.Count);
                        return;
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("MovingAverage.ComputeEMA(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }


        private void ComputeAMA(MAValue startpt)
        {
            object fastscObj = null;
            object slowscObj = null;

            // Both periods must be in mExConfig as boxed int values. Otherwise the AMA is not
            // computed and the series is left untouched.
            if(mExConfig.TryGetValue("FastSCPeriods", out fastscObj) == false || 
                mExConfig.TryGetValue("SlowSCPeriods", out slowscObj) == false || 
                fastscObj is int == false || 
                slowscObj is int == false)
            {
                Tracing.ErrorTrace("MovingAverage.ComputeAMA(), FastSCPeriods and/or SlowSCPeriods EX configuration not found or invalid. Unable to compute AMA.");
                return;
            }

            int fastSCPeriods = (int)fastscObj;
            int slowSCPeriods = (int)slowscObj;

            mData.BeginUpdate();
            try
            {
                // With fast 2 and slow 30, the smoothing constants are 2/3 ≈ 0.667 and 2/31 ≈
                // 0.0645.
                double fastSC = 2.0d / (fastSCPeriods + 1.0d);
                double slowSC = 2.0d / (slowSCPeriods + 1.0d);
                double alpha = 2.0d / (mPeriods + 1.0d);
                
                int startidx = 0;
                double accum = 0;

                if (startpt != null)
                {
                    startidx = startpt.DataIndex;
                    accum = startpt.Accum;
                }

                for (int i = startidx; i < mSrc.Count; i++)
                {
                    var srcdp = mSrc[i];

                    if (srcdp != null)
                    {
                        double srcval = srcdp.Value;

                        if (i == mPeriods - 1)
                        {
                            double eachCloseSUM = 0;
                            for (int k = 0; k < mPeriods; k++)
                            {
                                var srcdp2 = mSrc[k];
                                double value = srcdp2.Value;
                                eachCloseSUM += value;
                            }

                            double val = eachCloseSUM / mPeriods;

                            mData.AddDataPoint(new MAValue(srcdp.Time, val, accum, i));

                            accum = val;
                        }
                        else if (i > mPeriods - 1)
                        {
                            var srcdp2 = mSrc[i - mPeriods];
                            double srcval2 = srcdp2.Value;
                            // Net change across the window, from the value before its first one to
                            // the current one, is the numerator of the efficiency ratio.
                            double avgDelta = Math.Abs(srcval - srcval2);
                            double AMAEFratio = 0;
                            double Sigma = 0;

                            // j runs from i down to i-n+1 and reads j-1 down to i-n, so Sigma sums
                            // n absolute steps over the same span that avgDelta measures.
                            for (int j = i; j > i - mPeriods; j--)
                            {
                                var srcdp3 = mSrc[j];
                                double srcval3 = srcdp3.Value;

                                var srcdp4 = mSrc[j - 1];
                                double srcval4 = srcdp4.Value;

                                Sigma += Math.Abs(srcval3 - srcval4);
                            }

                            // The efficiency ratio lies in 0..1 by the triangle inequality. A flat
                            // window with Sigma 0 is given ratio 0, which avoids dividing by zero.
                            AMAEFratio = Sigma != 0 ? avgDelta / Sigma : 0;
                            double AMAsSC = AMAEFratio * (fastSC - slowSC) + slowSC;
                            double Power2 = AMAsSC * AMAsSC;
                            // Squaring the interpolated constant makes the slow end very slow.
                            // With fast 2 and slow 30, ratio 1 gives a weight of about 0.444 and
                            // ratio 0 about 0.00416.
                            double val = accum + (Power2) * (srcval - accum);

                            mData.AddDataPoint(new MAValue(srcdp.Time, val, accum, i));

                            accum = val;
                        }
                    }
                    else
                    {
                        Tracing.ErrorTrace("MovingAverage.ComputeAMA(), DataSourceValue is not valid i: {0}, mProvider.Count: {1} (check that XXXValue value class in the study implements IDataSourceValue.",
                            i, mSrc.Count);
                        return;
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("MovingAverage.ComputeAMA(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        private void ComputeSMMA(MAValue startpt)
        {
            if (mSrc.Count < mPeriods) { return; }

            mData.BeginUpdate();
            try
            {
                int startidx = 0;
                double accum = 0;
                double lastma = 0;

                
                // A resume takes its state from the point before the last one, which exists once
                // the last point lies past the seed index. In every other case the loop restarts
                // from the first source point.
                if (startpt != null && startpt.DataIndex >= mPeriods)
                {
                    startidx = startpt.DataIndex;
                    var lastMAValue = mData[mData.Count - 2] as MAValue;
                    lastma = lastMAValue.MA;
                    accum = lastMAValue.Accum;
                }

                for (int i = startidx; i < mSrc.Count; i++)
                {
                    var srcdp = mSrc[i];

                    if (srcdp != null)
                    {
                        if (i < mPeriods - 1)
                        {
                            accum += srcdp.Value;
                        }
                        else if (i == mPeriods - 1)
                        {
                            accum += srcdp.Value;

                            double val = accum / mPeriods;
                            mData.AddDataPoint(new MAValue(srcdp.Time, val, accum, i));

                            lastma = val;
                        }
                        else if (i > mPeriods - 1)
                        {
                            // Smoothed step: the sum drops the previous average and adds the new
                            // value. With n 3 and values 3,6,9,12, the seed sum is 18 with MA 6,
                            // then 18-6+12 = 24 gives MA 8.
                            accum = accum - lastma + srcdp.Value;

                            double val = accum / mPeriods;
                            mData.AddDataPoint(new MAValue(srcdp.Time, val, accum, i));

                            lastma = val;
                        }
                    }
                    else
                    {
                        Tracing.ErrorTrace("MovingAverage.ComputeSMMA(), DataSourceValue is not valid i: {0}, mProvider.Count: {1} (check that XXXValue value class in the study implements IDataSourceValue.",
                            i, mSrc.Count);
                        return;
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("MovingAverage.ComputeSMMA(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        private void ComputeLWMA(MAValue startpt)
        {
            if (mSrc.Count < mPeriods) { return; }

            mData.BeginUpdate();
            try
            {
                // n(n+1) is always even, so the integer division is exact. With n 3 the
                // denominator is 6.
                double denominator = mPeriods * (mPeriods + 1) / 2; // 분모
                int startidx = 0;
                if (startpt != null)
                {
                    startidx = startpt.DataIndex;
                }

                for (int i = startidx; i < mSrc.Count; i++)
                {
                    if (i >= mPeriods - 1)
                    {
                        double numerator = 0; // 분자

                        var srcdp = mSrc[i];

                        if (srcdp != null)
                        {
                            // The newest value gets weight n and the oldest gets 1. With n 3 and
                            // values 1,2,3, that is (3*3+2*2+1*1)/6 ≈ 2.333.
                            for (int j = 0; j < mPeriods; j++)
                            {
                                var srcdp2 = mSrc[i - j];
                                double value = srcdp2.Value;
                                numerator += (value * (mPeriods - j));
                            }

                            double val = numerator / denominator;

                            mData.AddDataPoint(new MAValue(srcdp.Time, val, 0, i));
                        }
                        else
                        {
                            Tracing.ErrorTrace("MovingAverage.ComputeLWMA(), DataSourceValue is not valid i: {0}, mProvider.Count: {1} (check that XXXValue value class in the study implements IDataSourceValue.",
                                i, mSrc.Count);

                            return;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("MovingAverage.ComputeLWMA(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        private void ComputeTMA(MAValue startpt)
        {
            if (mSrc.Count < mPeriods) { return; }

            mData.BeginUpdate();
            try
            {
                double[] weight = new double[mPeriods];
                double weightsum = 0; // 분모

                // Builds symmetric triangular weights indexed by how far back a value lies. With n
                // 5 the weights are 1,2,3,2,1 (sum 9), and with n 4 they are 1,2,2,1 (sum 6).
                for (int i = 0; i < mPeriods; i++)
                {
                    if (i < mPeriods / 2)
                    {
                        weight[i] = i + 1;
                        weightsum += weight[i];
                    }
                    else
                    {
                        weight[i] = mPeriods - i;
                        weightsum += weight[i];
                    }
                }

                int startidx = 0;
                if (startpt != null)
                {
                    startidx = startpt.DataIndex;
                }

                for (int i = startidx; i < mSrc.Count; i++)
                {
                    if (i >= mPeriods - 1)
                    {
                        double numerator = 0;

                        var srcdp = mSrc[i];

                        // Because the weights are symmetric, weight[j] applied to the value j
                        // points back gives the same result as applying it in forward order.
                        for (int j = 0; j < mPeriods; j++)
                        {
                            var srcdp2 = mSrc[i - j];
                            double value = srcdp2.Value;
                            numerator += (value * weight[j]);
                        }

                        double val = numerator / weightsum;

                        mData.AddDataPoint(new MAValue(srcdp.Time, val, 0, i));
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("BarMovingAverage.ComputeTMA(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        private void ComputeWWMA(MAValue startpt)
        {
            mData.BeginUpdate();
            try
            {
                int startidx = 0;
                double accum = 0;

                if (startpt != null)
                {
                    startidx = startpt.DataIndex;
                    accum = startpt.Accum;
                }

                for(int i = startidx; i < mSrc.Count; ++i)
                {
                    var srcdp = mSrc[i];

                    // Wilder's average is seeded, like EMA, with the simple average of source
                    // indexes 0..n-1. It has no count or null guard, so fewer than n points add
                    // nothing.
                    if(i == mPeriods - 1)
                    {
                        double eachCloseSUM = 0;
                        for (int j = 0; j < mPeriods; j++)
                        {
                            var srcdp2 = mSrc[j];
                            double value = srcdp2.Value;
                            eachCloseSUM += value;
                        }

                        double val = eachCloseSUM / mPeriods;

                        mData.AddDataPoint(new MAValue(srcdp.Time, val, accum, i));

                        accum = val;
                    }
                    else if(i > mPeriods - 1)
                    {
                        // Wilder step with weight 1/n: with n 3, a seed of 2 and a next value of
                        // 6, the result is (6+2*2)/3 ≈ 3.333.
                        double val = (srcdp.Value + accum * (mPeriods - 1)) / mPeriods;

                        mData.AddDataPoint(new MAValue(srcdp.Time, val, accum, i));

                        accum = val;
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("ComputeWWMA.Compute(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        private void ComputeLSMA(MAValue startpt)
        {
            if (mSrc.Count < mPeriods) { return; }

            mData.BeginUpdate();
            try
            {
                int startidx = 0;
                if (startpt != null)
                {
                    startidx = startpt.DataIndex;
                }

                for (int i = startidx; i < mSrc.Count; i++)
                {
                    if (i >= mPeriods - 1)
                    {
                        var srcdp = mSrc[i];

                        // A new regression is fitted for each window, with x = j counting back
                        // from the newest value at j 0.
                        var regression = new LinearRegression();

                        for (int j = 0; j < mPeriods; j++)
                        {
                            regression.AddPoint(j, mSrc[i - j].Value);
                        }

                        regression.Compute();

                        // The regression's a becomes the plotted value and its b is kept in Accum.
                        // A failed fit stops the loop, and points added before it stay in the
                        // series.
                        if(regression.Computed == true)
                            mData.AddDataPoint(new MAValue(srcdp.Time, ma: regression.a, acc: regression.b, idx: i));
                        else
                        {
                            Tracing.ErrorTrace("MovingAverage.ComputeLSMA(), Regression failed.");
                            return;
                        }

                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("MovingAverage.ComputeLSMA(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        private void ComputeHMA(MAValue startpt)
        {
            if (mSrc.Count < mPeriods) { return; }

            mData.BeginUpdate();
            try
            {
                MovingAverage lwma = null, lwma_half = null;

                // On a resume the child averages from the previous call are reused. A null start
                // point, as after ReCompute or Reset, builds new ones.
                if (startpt != null && mState != null && mState is MovingAverage[])
                {
                    // use the state of previous computation state
                }
                else
                {
                    // initialize both LWMA - periods & periods/2
                    lwma = new MovingAverage(mSrc, MAType.LWMA, mPeriods);
                    // The half-period is truncated, so with n 9 it uses 4 and with n 11 it uses 5.
                    lwma_half = new MovingAverage(mSrc, MAType.LWMA, mPeriods / 2);

                    mState = new MovingAverage[] { lwma, lwma_half };

                }
                lwma = ((MovingAverage[])mState)[0];
                lwma_half = ((MovingAverage[])mState)[1];

                // Each child resumes from its own last point, so both child series cover the
                // current source before they are read below.
                lwma.Update();
                lwma_half.Update();

                // A child LWMA's first point comes from source index periods-1, so subtracting
                // this offset turns a source index into an index in lwma.Data.
                int lwma_offset = mPeriods - 1;
                // This is the half series' own lag of half - 1. The index read from
                // lwma_half.Data depends on this arithmetic, so change the two together.
                int lwma_half_offset = mPeriods / 2 - 1;
                // Length of the final LWMA over the raw Hull series. With n 9 it is 3 and with n
                // 16 it is 4, so the denominator is 6 or 10.
                int periodForSQMA = (int)(Math.Round(Math.Sqrt(mPeriods), 0));

                double denominator = periodForSQMA * (periodForSQMA + 1) / 2; // 분모
                int startidx = 0;
                if (startpt != null)
                {
                    startidx = startpt.DataIndex;
                }

                for (int i = startidx; i < mSrc.Count; i++)
                {
                    // An output needs periodForSQMA raw Hull values, each of which needs a
                    // full-period LWMA. With n 9 the first output is at source index 8+2 = 10.
                    if (i >= lwma_offset + periodForSQMA - 1)
                    {
                        double numerator = 0; // 분자

                        
                        for (int j = 0; j < periodForSQMA; j++)
                        {
                            var lwma_value = ((MAValue)lwma.Data[i - j - lwma_offset]).Value;
                            var lwma_half_value = ((MAValue)lwma_half.Data[i - j - lwma_half_offset]).Value; 

                            // Raw Hull value for source index i-j: twice the half-period LWMA
                            // minus the full-period LWMA. It is then weighted from periodForSQMA
                            // for the newest down to 1.
                            double value = (2 * lwma_half_value) - lwma_value;

                            numerator += (value * (periodForSQMA - j));
                        }

                        double val = numerator / denominator;

                        mData.AddDataPoint(new MAValue(mSrc[i].Time, val, 0, i));
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("MovingAverage.ComputeLWMA(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        #region IEnumerable
        /// <summary>
        /// Enumerates the stored MAValue points.
        /// </summary>
        public System.Collections.IEnumerator GetEnumerator()
        {
            return mData.GetEnumerator();
        }
        #endregion
    }


}
