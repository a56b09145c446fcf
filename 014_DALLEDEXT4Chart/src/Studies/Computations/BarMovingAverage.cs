/*
 * Computes one of several moving averages of a chosen bar price over the provider's bar series and
 * stores one MAValue per bar in a DataSeries, starting at bar index mPeriods - 1 (HMA starts
 * later). ReCompute clears and rebuilds from bar 0, Update resumes from the last stored point, and
 * Reset only clears; the first two go through Compute, which dispatches on the MA type fixed at
 * construction. Each MAValue keeps the bar index it belongs to and an Accum value with the state
 * the recursive types need, so an incremental update recomputes the last bar without replaying the
 * series. Changes to the stored series are re-raised as this object's DataSourceUpdated event.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Util;

namespace DALLEDEX.T4Chart.Studies.Computations
{
	internal class BarMovingAverage : IDataProvider
	{
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		/// <summary>
		/// One computed point: MA is the average, DataIndex the source bar index, and Accum the
		/// per-type resume state (the window sum less the current bar for SMA, the previous average
		/// for EMA, Adaptive and Wilder, the running sum for SMMA, regression.b for LSMA, and 0 for
		/// LWMA, TMA and HMA).
		/// </summary>
		public class MAValue : IDataPointValue
		{
			private readonly DateTime mTime;

			public readonly double MA;
			public readonly double Accum;
            public readonly int DataIndex;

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
            /// The explicit interface value returns the whole point rather than the number, so
            /// IDataSourceValue consumers can also reach Accum and DataIndex.
            /// </summary>
            object IDataSourceValue.Value { get { return this; } }
		}

        /// <summary>
        /// Source of bars, indexed by bar position; its definition must expose OPEN, HIGH, LOW and
        /// CLOSE fields.
        /// </summary>
        private readonly DataProvider.IDataProvider mProvider = null;
		private readonly MAType mMAType;
		private readonly MAPriceType mPriceType;
		private readonly int mPeriods;
		private readonly DataField mOpenField;
		private readonly DataField mHighField;
		private readonly DataField mLowField;
		private readonly DataField mCloseField;
		/// <summary>
		/// Defaults to a fresh series; the constructor taking storage replaces it with the caller's
		/// series.
		/// </summary>
		private readonly DataSeries mData = new DataSeries();
        // For HMA computation
        private Object mState = null;
        /// <summary>
        /// Extra named settings, read only by ComputeAMA (FastSCPeriods and SlowSCPeriods as boxed
        /// Int32); they must be set through SetExConfig before an Adaptive computation runs.
        /// </summary>
        private Dictionary<string, object> mExConfig = new Dictionary<string, object>();

        public DataDefinition DataDefinition { get { return DataDef; } }
        public IDataSource Data { get { return mData; } }

        /// <summary>
        /// Shared by every instance and built once in the static constructor with a single MA
        /// field.
        /// </summary>
        public static readonly DataDefinition DataDef;
        

        /// <summary>
        /// Rejects periods below 1 before touching the provider, then caches the four price fields
        /// that GetBarPrice reads for every bar.
        /// </summary>
        public BarMovingAverage(IDataProvider provider, MAType matype, MAPriceType pricetype, int periods)
        {
            if (periods < 1) throw new ArgumentException(string.Format("Moving average computation minimum periods value is 1. {0} passed as parameter.", periods), "periods");

            mProvider = provider;
            mMAType = matype;
            mPriceType = pricetype;
            mPeriods = periods;
            mOpenField = provider.DataDefinition["OPEN"];
            mHighField = provider.DataDefinition["HIGH"];
            mLowField = provider.DataDefinition["LOW"];
            mCloseField = provider.DataDefinition["CLOSE"];
            // Forwards every update of the stored series to this object's subscribers, with this
            // object as sender.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Same as the other constructor, but results go into the caller-supplied series, which the
        /// event forwarding then watches.
        /// </summary>
        public BarMovingAverage(IDataProvider provider, MAType matype, MAPriceType pricetype, int periods, DataSeries storage)
        {
            if (periods < 1) throw new ArgumentException(string.Format("Moving average computation minimum periods value is 1. {0} passed as parameter.", periods), "periods");

            mProvider = provider;
            mMAType = matype;
            mPriceType = pricetype;
            mPeriods = periods;
            mOpenField = provider.DataDefinition["OPEN"];
            mHighField = provider.DataDefinition["HIGH"];
            mLowField = provider.DataDefinition["LOW"];
            mCloseField = provider.DataDefinition["CLOSE"];
            mData = storage;
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Handler exceptions are traced and swallowed so a failing subscriber does not propagate
        /// back into the series call that raised the update.
        /// </summary>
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
                    Tracing.ErrorTrace("BarMovingAverage.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// Overwrites any earlier value under the same key; ComputeAMA reads it the next time it
        /// runs.
        /// </summary>
        public void SetExConfig(string key, object value)
        {
            mExConfig[key] = value;
        }

		/// <summary>
		/// Full rebuild from bar 0; for HMA the null start also discards the cached inner averages.
		/// </summary>
		public void ReCompute()
		{
			mData.Clear();
			Compute(null);
		}
		
		/// <summary>
		/// Incremental path. When the provider's series carries a BaseDataPoint, stored points
		/// later than that bar's time are dropped first so they get recomputed; the last remaining
		/// point goes to Compute, which restarts at its DataIndex and recomputes that bar too.
		/// </summary>
		public void Update()
		{
			if (mData.Count == 0) Compute(null);
            else
            {
                MAValue startPt = null;
                BarDataSeries p = mProvider.Data as BarDataSeries;
                IBarDataPoint basedp = null;
                if (p != null && (basedp = p.GetExData("BaseDataPoint") as IBarDataPoint) != null)
                {
                    IDataPointValue dp = mData.GetLastItem();
                    // Removes from the end while points are newer than the base bar; a null dp
                    // falls back to the plain last item below, and a null start makes Compute
                    // rebuild from bar 0.
                    while (dp != null && dp.Time > basedp.Time)
                    {
                        mData.RemoveDataPoint(dp);
                        dp = mData.GetLastItem();
                    }
                    startPt = dp as MAValue;
                }
                if (startPt == null) startPt = mData.GetLastItem() as MAValue;

                Compute(startPt);
            }
		}

		public void Reset()
		{
			mData.Clear();
		}
		
		/// <summary>
		/// An unsupported type only traces an error and leaves the stored series unchanged.
		/// </summary>
		private void Compute(MAValue startpt)
		{
			switch (mMAType)
			{
			case MAType.SMA: ComputeSMA(startpt); break;
			case MAType.EMA: ComputeEMA(startpt); break;
            case MAType.SMMA: ComputeSMMA(startpt); break;
			case MAType.LWMA: ComputeLWMA(startpt); break;
			case MAType.TMA: ComputeTMA(startpt); break;
            case MAType.WilderMA: ComputeWWMA(startpt); break;
            case MAType.LSMA: ComputeLSMA(startpt); break;
            case MAType.HMA: ComputeHMA(startpt); break;
            case MAType.Adaptive: ComputeAMA(startpt); break;
			default: Tracing.ErrorTrace("BarMovingAverage.Compute(), MAType.{0} is not implemented or supported.", mMAType); break;
			}
		}

		/// <summary>
		/// Running-sum SMA: each price is added, the average is emitted once the window is full,
		/// then the window's oldest bar is subtracted. With 3 periods and prices 1, 2, 3, 4: bar 2
		/// gives sum 6, MA 2, Accum 3, then subtracts 1; bar 3 gives sum 9, MA 3, Accum 5.
		/// </summary>
		private void ComputeSMA(MAValue startpt)
		{
			// Too few bars for one full window leaves the series untouched.
			if (mProvider.Data.Count < mPeriods) return;

			mData.BeginUpdate();
			try
			{
				int equalIndexFrom = 0;
				Double cumvalue = 0;
				if (startpt != null)
				{
					equalIndexFrom = startpt.DataIndex;
					// Accum is the window sum without that bar, so adding the bar's current price
					// rebuilds the same window even if that price has changed.
					cumvalue = startpt.Accum;
				}

				for (int i = equalIndexFrom; i < mProvider.Data.Count; i++)
				{
					IDataSourceValue v = mProvider.Data[i];
					double p = GetBarPrice(v);

					cumvalue += p;
					if (i < mPeriods - 1) continue;

					double ma = cumvalue / mPeriods;
                    // Accum is stored before the oldest bar is subtracted, which is the state a
                    // resume at this index expects.
                    mData.AddDataPoint(new MAValue(v.Time, ma, cumvalue - p, i));

					// Keep accumulating and deduct the bottom bar when period size reached.
					IDataSourceValue bvalue = mProvider.Data[i - mPeriods + 1];
					double bprice = GetBarPrice(bvalue);
					cumvalue -= bprice;
				}
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("BarMovingAverage.ComputeSMA(), Computation failed. {0}", e);
			}
			finally
			{
				mData.EndUpdate();
			}
		}

		/// <summary>
		/// Seeds with the SMA of the first mPeriods bars at index mPeriods - 1, then applies last +
		/// sf * (price - last) with sf = 2 / (periods + 1). With 3 periods sf is 0.5; prices 1, 2,
		/// 3, 4 give seed 2, then 2 + 0.5 * (4 - 2) = 3 at bar 3. Fewer bars than periods simply
		/// add nothing.
		/// </summary>
		private void ComputeEMA(MAValue startpt)
		{
			mData.BeginUpdate();
			try
			{
				double sf = 2.0 / (mPeriods + 1.0);

                int equalIndexFrom = 0;
                Double emalast = 0;
                if (startpt != null)
                {
                    equalIndexFrom = startpt.DataIndex;
                    emalast = startpt.Accum;
                }

                for (int i = equalIndexFrom; i < mProvider.Data.Count; i++)
				{
					IDataSourceValue v = mProvider.Data[i];
					double p = GetBarPrice(v);

                    if (i == mPeriods - 1)
                    {
                        // Compute initial SMA for first EMA value
                        double sma = 0;
                        for (int j = 0; j < mPeriods; j++)
                        {
                            double x = GetBarPrice(mProvider.Data[j]);
                            sma += x;
                        }

                        double sma_ = sma / mPeriods;
                        // The seed point stores the value held before seeding (0 on a full run) as
                        // Accum; a resume at this index re-seeds from the raw bars anyway.
                        mData.AddDataPoint(new MAValue(v.Time, sma_, emalast, i));

                        emalast = sma_;
                    }
                    else if (i > mPeriods - 1)
                    {
                        double ema = (p - emalast) * sf + emalast;
                        // Accum holds the previous EMA, so a resume at this bar recomputes it from
                        // the same predecessor.
                        mData.AddDataPoint(new MAValue(v.Time, ema, emalast, i));

                        emalast = ema;
					}
				}
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("BarMovingAverage.ComputeEMA(), Computation failed. {0}", e);
			}
			finally
			{
				mData.EndUpdate();
			}
		}

        /// <summary>
        /// Adaptive average whose smoothing follows an efficiency ratio, the net price change over
        /// the window divided by the sum of bar-to-bar changes. The ratio moves the smoothing
        /// constant between slowSC and fastSC, and the constant is squared before use. Returns
        /// without touching the series when either setting is missing or not a boxed Int32.
        /// </summary>
        private void ComputeAMA(MAValue startpt)
        {
            object cs_, fs_;
            if (!mExConfig.TryGetValue("FastSCPeriods", out cs_) ||
                !mExConfig.TryGetValue("SlowSCPeriods", out fs_) ||
                !(cs_ is Int32) ||
                !(fs_ is Int32))
            {
                Tracing.ErrorTrace("BarMovingAverage.ComputeAMA(), FastSCPeriods and/or SlowSCPeriods EX configuration not found or invalid. Unable to compute AMA.");
                return;
            }

            int FastSCPeriods = (int)cs_;
            int SlowSCPeriods = (int)fs_;
            
            mData.BeginUpdate();
            try
            {
                // Example: FastSCPeriods 2 and SlowSCPeriods 30 give 0.667 and 0.0645; a ratio of
                // 1 then yields smoothing 0.444, a ratio of 0 about 0.0042.
                double fastSC = 2.0 / (FastSCPeriods + 1.0);
                double slowSC = 2.0 / (SlowSCPeriods + 1.0);
                double sf = 2.0 / (mPeriods + 1.0);

                int equalIndexFrom = 0;
                Double amalast = 0;
                if (startpt != null)
                {
                    equalIndexFrom = startpt.DataIndex;
                    amalast = startpt.Accum;
                }

                for (int i = equalIndexFrom; i < mProvider.Data.Count; i++)
                {
                    IDataSourceValue v = mProvider.Data[i];
                    double p = GetBarPrice(v);

                    if (i == mPeriods - 1)
                    {
                        // Compute initial SMA for first AMA value
                        double sma = 0;
                        for (int j = 0; j < mPeriods; j++)
                        {
                            double x = GetBarPrice(mProvider.Data[j]);
                            sma += x;
                        }

                        double sma_ = sma / mPeriods;
                        mData.AddDataPoint(new MAValue(v.Time, sma_, amalast, i));

                        amalast = sma_;
                    }
                    else if (i > mPeriods - 1)
                    {
                        // Here i is at least mPeriods, so i - mPeriods and every j - 1 below are
                        // valid bar indexes.
                        IDataSourceValue vb = mProvider.Data[i - mPeriods];
                        double pb = GetBarPrice(vb);

                        // Absolute net price change across the window, from the bar before its
                        // oldest bar to the current one, the same span as the volatility sum.
                        double direction = Math.Abs(p - pb);
                        double volatility = 0;
                        // Sums absolute bar-to-bar changes over mPeriods steps ending at the
                        // current bar; the earliest pair uses bar i - mPeriods.
                        for (int j = i; j > i - mPeriods; j--)
                        {
                            IDataSourceValue vj = mProvider.Data[j];
                            double pj = GetBarPrice(vj);
                            IDataSourceValue vk = mProvider.Data[j - 1];
                            double pk = GetBarPrice(vk);
                            volatility += Math.Abs(pj - pk);
                        }

                        // A flat window has zero volatility, so the ratio is forced to 0 and the
                        // slow constant applies.
                        double er = volatility == 0 ? 0 : direction / volatility;
                        double sc = er * (fastSC - slowSC) + slowSC;
                        double smooth = sc * sc;
                        double ama = amalast + smooth * (p - amalast);

                        mData.AddDataPoint(new MAValue(v.Time, ama, amalast, i));

                        amalast = ama;
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("BarMovingAverage.ComputeAMA(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Smoothed average kept as a running sum: after seeding with the sum of the first mPeriods
        /// bars, each bar does sum = sum - previous SMMA + price and SMMA = sum / periods. With 3
        /// periods and prices 1, 2, 3, 4: seed sum 6 and SMMA 2, then sum 8 and SMMA 2.667 at bar
        /// 3. Accum stores the sum after the bar.
        /// </summary>
        private void ComputeSMMA(MAValue startpt)
        {
            if (mProvider.Data.Count < mPeriods) return;

            mData.BeginUpdate();
            try
            {
                int equalIndexFrom = 0;
                Double smalast = 0;
                Double cumvalue = 0;
                // Resuming needs the point before startpt. Points are added one per bar from bar
                // mPeriods - 1, so position DataIndex - mPeriods holds the previous bar's point;
                // when startpt is the seed point there is none, and the loop restarts from bar 0.
                if (startpt != null && startpt.DataIndex >= mPeriods)
                {
                    equalIndexFrom = startpt.DataIndex;
                    MAValue lastma = mData[equalIndexFrom - mPeriods] as MAValue;
                    smalast = lastma.MA;
                    cumvalue = lastma.Accum;
                }

                for (int i = equalIndexFrom; i < mProvider.Data.Count; i++)
                {
                    IDataSourceValue v = mProvider.Data[i];
                    double p = GetBarPrice(v);

                    if (i < mPeriods - 1)
                    {
                        cumvalue += p;
                    }
                    else if (i == mPeriods - 1)
                    {
                        cumvalue += p;
                        double smma_ = cumvalue / mPeriods;

                        mData.AddDataPoint(new MAValue(v.Time, smma_, cumvalue, i));

                        smalast = smma_;
                    }
                    else if (i > mPeriods - 1)
                    {
                        cumvalue = cumvalue - smalast + p;
                        double smma = cumvalue / mPeriods;

                        mData.AddDataPoint(new MAValue(v.Time, smma, cumvalue, i));

                        smalast = smma;
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("BarMovingAverage.ComputeSMMA(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Recomputes each window from scratch: the newest bar weighs mPeriods and the oldest 1,
        /// divided by the weight total. With 3 periods and prices 1, 2, 3: (3*3 + 2*2 + 1*1) / 6 =
        /// 2.333. Accum is stored as 0.
        /// </summary>
        private void ComputeLWMA(MAValue startpt)
        {
            if (mProvider.Data.Count < mPeriods) return;

            mData.BeginUpdate();
            try
            {
                // The integer arithmetic is exact because n(n+1) is always even; 3 periods give 6.
                double denom = mPeriods * (mPeriods + 1) / 2;

                int equalIndexFrom = 0;
                if (startpt != null)
                {
                    equalIndexFrom = startpt.DataIndex;
                }

                for (int i = equalIndexFrom; i < mProvider.Data.Count; i++)
                {
                    if (i < mPeriods - 1) continue;

                    // Apply linear weight
                    double cumnum = 0;
                    for (int j = 0; j < mPeriods; j++)
                    {
                        double v = GetBarPrice(mProvider.Data[i - j]);
                        cumnum += v * (mPeriods - j);
                    }                    
                    double wma = cumnum / denom;

                    mData.AddDataPoint(new MAValue(mProvider.Data[i].Time, wma, 0, i));
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("BarMovingAverage.ComputeLWMA(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Triangular average done as one weighted pass: weights rise to the middle and fall back,
        /// and the symmetric window is applied from the newest bar to the oldest.
        /// </summary>
        private void ComputeTMA(MAValue startpt)
        {
            if (mProvider.Data.Count < mPeriods) return;

            mData.BeginUpdate();
            try
            {
                // Compute TMA weight array
                double[] W = new double[mPeriods];
                double denom = 0;
                // The test uses integer division. 5 periods give weights 1, 2, 3, 2, 1 (total 9);
                // 4 periods give 1, 2, 2, 1 (total 6).
                for (int i = 0; i < mPeriods; i++)
                {
                    if (i < mPeriods / 2)
                    {
                        W[i] = i + 1;
                        denom += W[i];
                    }
                    else
                    {
                        W[i] = mPeriods - i;
                        denom += W[i];
                    } 
                }

                int equalIndexFrom = 0;
                if (startpt != null)
                {
                    equalIndexFrom = startpt.DataIndex;
                }

                for (int i = equalIndexFrom; i < mProvider.Data.Count; i++)
                {
                    if (i < mPeriods - 1) continue;

                    // Apply weighted moving average
                    double cumnum = 0;
                    for (int j = 0; j < mPeriods; j++)
                    {
                        double v = GetBarPrice(mProvider.Data[i - j]);
                        cumnum += v * W[j];
                    }                    
                    double tma = cumnum / denom;

                    mData.AddDataPoint(new MAValue(mProvider.Data[i].Time, tma, 0, i));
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

        /// <summary>
        /// Wilder average: seeded with an SMA like EMA, then each bar gives (price + previous *
        /// (periods - 1)) / periods, a smoothing factor of 1/periods. With 3 periods, seed 2 and
        /// price 4 give (4 + 2*2) / 3 = 2.667. Accum holds the previous value for resuming.
        /// </summary>
        private void ComputeWWMA(MAValue startpt)
        {
            mData.BeginUpdate();
            try
            {
                int equalIndexFrom = 0;
                Double wmalast = 0;
                if (startpt != null)
                {
                    equalIndexFrom = startpt.DataIndex;
                    wmalast = startpt.Accum;
                }

                for (int i = equalIndexFrom; i < mProvider.Data.Count; i++)
                {
                    IDataSourceValue v = mProvider.Data[i];
                    double p = GetBarPrice(v);

                    if (i == mPeriods - 1)
                    {
                        // Compute initial SMA for first WWMA value
                        double sma = 0;
                        for (int j = 0; j < mPeriods; j++)
                        {
                            double x = GetBarPrice(mProvider.Data[j]);
                            sma += x;
                        }

                        double sma_ = sma / mPeriods;
                        mData.AddDataPoint(new MAValue(v.Time, sma_, wmalast, i));

                        wmalast = sma_;
                    }
                    else if (i > mPeriods - 1)
                    {
                        double wwma = (p + wmalast * (mPeriods - 1)) / mPeriods;
                        mData.AddDataPoint(new MAValue(v.Time, wwma, wmalast, i));

                        wmalast = wwma;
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

        /// <summary>
        /// Fits a new LinearRegression to each window, with x = 0 for the current bar and x rising
        /// toward older bars; MA takes regression.a and Accum takes regression.b. A failed fit
        /// stops the run at that bar, and the finally block still ends the update.
        /// </summary>
        private void ComputeLSMA(MAValue startpt)
        {
            if (mProvider.Data.Count < mPeriods) return;

            mData.BeginUpdate();
            try
            {
                int equalIndexFrom = 0;
                if (startpt != null)
                {
                    equalIndexFrom = startpt.DataIndex;
                }

                for (int i = equalIndexFrom; i < mProvider.Data.Count; i++)
                {
                    if (i < mPeriods - 1) continue;

                    IDataSourceValue v = mProvider.Data[i];
                    
                    LinearRegression regression = new LinearRegression();
                    for (int j = 0; j < mPeriods; j++)
                    {
                        IDataSourceValue vj = mProvider.Data[i - j];
                        double p = GetBarPrice(vj);
                        regression.AddPoint(j, p); 
                    }
                    regression.Compute();

                    if (regression.Computed)
                    {
                        mData.AddDataPoint(new MAValue(v.Time, regression.a, regression.b, i));
                    }
                    else
                    {
                        Tracing.ErrorTrace("BarMovingAverage.ComputeLSMA(), Regression failed.");
                        return;
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("BarMovingAverage.ComputeLSMA(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Combines two inner LWMA computations over the same bars, one with mPeriods and one with
        /// half of it: for each bar, the values 2 * halfLWMA - fullLWMA of the last n bars, n being
        /// the square root of mPeriods, are weighted n down to 1. A period of 1 returns early
        /// because its half, 0, would be rejected by the inner constructor.
        /// </summary>
        private void ComputeHMA(MAValue startpt)
        {
            if (mProvider.Data.Count < mPeriods || mPeriods < 2) return;

            mData.BeginUpdate();
            try
            {
                // Half period, truncated before the cast. A period of 9 gives 4.5, which is
                // truncated to 4; a period of 10 gives 5.
                int halfP = (int)Convert.ChangeType(Math.Truncate(mPeriods / 2.0), typeof(int));
                
                // Cached inner averages are reused only on an incremental call; a null start
                // builds new ones so they match a fresh run.
                if (startpt != null && mState != null && (mState is BarMovingAverage[]))
                {
                    // Continue cached LWMA computation
                }
                else
                {
                    // Create new MA cache
                    BarMovingAverage maP = new BarMovingAverage(this.mProvider, MAType.LWMA, this.mPriceType, this.mPeriods);
                    BarMovingAverage maHalfP = new BarMovingAverage(this.mProvider, MAType.LWMA, this.mPriceType, halfP);
                    mState = new BarMovingAverage[] { maP, maHalfP };
                }

                BarMovingAverage P = ((BarMovingAverage[])mState)[0];
                BarMovingAverage HalfP = ((BarMovingAverage[])mState)[1];

                // Compute LWMA (period P, full length) and LWMA (period P, half length)
                P.Update();
                HalfP.Update();

                int shiftP = mPeriods - 1;
                int shiftHalfP = mPeriods - halfP - 1;

                // Convert rounds to the nearest integer instead of truncating: 9 periods give 3,
                // 10 give 3 (3.16), 14 give 4 (3.74).
                int n = (int)Convert.ChangeType(Math.Sqrt(mPeriods), typeof(int));
                double denom = (n * (n + 1)) / 2.0;

                Tracing.InfoTrace("BarMovingAverage.ComputeHMA(), P: {0}, n: {1}", mPeriods, n);

                int equalIndexFrom = 0;
                if (startpt != null)
                {
                    equalIndexFrom = startpt.DataIndex;
                }

                for (int i = equalIndexFrom; i < mProvider.Data.Count; i++)
                {
                    // dtIdx is the distance from the end of the provider series, 1 for the last
                    // bar; inner points are read at the same distance from their own ends, which
                    // lines them up with bar i because both inner series end at the last bar.
                    int dtIdx = mProvider.Data.Count - i;
                    // Skips bars until both inner series reach n - 1 points further back. With 9
                    // periods (half 4, n 3) the full LWMA starts at bar 8, so the first output is
                    // at bar 10.
                    if (P.Data.Count < dtIdx + n - 1 || HalfP.Data.Count < dtIdx + n - 1) continue;

                    double cumnum = 0;
                    double lastWmaP = 0;
                    for (int j = 0; j < n; j++)
                    {
                        lastWmaP = ((MAValue)P.Data[P.Data.Count - dtIdx - j]).Value;
                        double lastWmaHalfP = ((MAValue)HalfP.Data[HalfP.Data.Count - dtIdx - j]).Value;

                        double v = 2 * lastWmaHalfP - lastWmaP;
                        cumnum += v * (n - j);
                    }                    
                    double lwma = cumnum / denom;

                    mData.AddDataPoint(new MAValue(mProvider.Data[i].Time, lwma, 0, i));
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("BarMovingAverage.ComputeLWMA(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

		/// <summary>
		/// Reads CLOSE first and falls back to it for any price type not listed. With high 10, low
		/// 6 and close 9: Average 8, Typical 8.333, Weighted (10 + 6 + 9 + 9) / 4 = 8.5.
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
			case MAPriceType.Weighted: price = (((Double)mHighField.GetFieldValue(bar)) + ((Double)mLowField.GetFieldValue(bar)) + close + close) / 4.0d; break;
			}
			return price;
		}

		/// <summary>
		/// Enumerates the stored MA points, not the provider's bars.
		/// </summary>
		public IEnumerator GetEnumerator()
		{
			return mData.GetEnumerator();
		}

        static BarMovingAverage()
        {
            DataDef = new DataDefinition("MA", typeof(MAValue));

            DataDef.AddDataField(new DataField<MAValue, double>("MA", (v) => v.MA, true, "", true, true));
        }
	}
}
