/*
 * Computes a volume-weighted average price and a running standard deviation over the bars of a
 * source provider, and publishes them as a series of VWAPValue points. Without an anchor time the
 * running totals restart whenever a bar's trade date differs from the previous bar's. With an
 * anchor they start at the first bar at or after the anchor and never restart. ReCompute clears
 * the series and rebuilds from the first bar, while Update resumes from the last stored point,
 * using the totals that each point carries. Update notifications from the storage series are
 * re-raised to this provider's subscribers with this object as sender.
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
    internal class BarVWAP : IDataProvider
    {
        private IDataProvider mProvider = null;
        /// <summary>
        /// Chooses which bar price GetBarPrice feeds into the average; price types it does not
        /// handle fall back to the close.
        /// </summary>
        private MAPriceType mPriceType;
        private DataField mOpenField;
        private DataField mHighField;
        private DataField mLowField;
        private DataField mCloseField;
        private DataField mVolumeField;
        /// <summary>
        /// Null selects the per-trade-date VWAP in Compute; a value selects the anchored form.
        /// </summary>
        private DateTime? mAnchorPoint = null;
        public static readonly DataDefinition DataDef;
        /// <summary>
        /// Output series; the storage constructor replaces it with a series supplied by the caller.
        /// </summary>
        private DataSeries mData = new DataSeries();

        public BarVWAP(IDataProvider provider, MAPriceType pricetype)
        {
            mProvider = provider;
            mPriceType = pricetype;
            // Field lookups are resolved once here and then read for each bar in GetBarPrice.
            mOpenField = provider.DataDefinition["OPEN"];
            mHighField = provider.DataDefinition["HIGH"];
            mLowField = provider.DataDefinition["LOW"];
            mCloseField = provider.DataDefinition["CLOSE"];
            mVolumeField = provider.DataDefinition["VOLUME"];
            // Re-raises the storage series' updates so that subscribers receive this provider, not
            // the series, as the sender.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public BarVWAP(IDataProvider provider, MAPriceType pricetype, DateTime anchorPoint)
        {
            mProvider = provider;
            mPriceType = pricetype;
            // Setting the anchor is the only difference from the first constructor, and it
            // switches Compute to ComputeAnchoredVWAP.
            mAnchorPoint = anchorPoint;
            mOpenField = provider.DataDefinition["OPEN"];
            mHighField = provider.DataDefinition["HIGH"];
            mLowField = provider.DataDefinition["LOW"];
            mCloseField = provider.DataDefinition["CLOSE"];
            mVolumeField = provider.DataDefinition["VOLUME"];
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public BarVWAP(IDataProvider provider, MAPriceType pricetype, DataSeries storage)
        {
            mProvider = provider;
            mPriceType = pricetype;
            mOpenField = provider.DataDefinition["OPEN"];
            mHighField = provider.DataDefinition["HIGH"];
            mLowField = provider.DataDefinition["LOW"];
            mCloseField = provider.DataDefinition["CLOSE"];
            mVolumeField = provider.DataDefinition["VOLUME"];
            // The subscription follows the swap, so only the caller's series is forwarded; the
            // series made by the field initializer is never subscribed.
            mData = storage;
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            // Raise the event to subscribers.
            if (DataSourceUpdated != null)
            {
                // A subscriber's exception is traced here instead of propagating back into the
                // storage series that raised the update.
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("BarVWAP.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        public void ReCompute()
        {
            // Clearing first makes Compute start at bar 0 with all totals at zero.
            mData.Clear();
            Compute(null);
        }

        public void Update()
        {
            if (mData.Count == 0)
                Compute(null);
            else
            {
                // The last point holds the totals from before its own bar, so Compute recalculates
                // that bar to the same value and then carries on with the later bars.
                var startpt = mData.GetLastItem() as VWAPValue;
                Compute(startpt);
            }
        }

        public void Reset()
        {
            // Only clears; the next Update sees an empty series and rebuilds from the first bar.
            mData.Clear();
        }

        private void Compute(VWAPValue startpt)
        {
            if (mAnchorPoint != null)
                ComputeAnchoredVWAP(startpt);
            else
                ComputeVWAP(startpt);
        }

        private void ComputeVWAP(VWAPValue startpt)
        {
            // EndUpdate sits in the finally block, so it pairs with this call even on the early
            // return for empty data or on an exception.
            mData.BeginUpdate();
            try
            {
                // If the source's data is not a BarDataSeries, the cast throws and the catch below
                // traces the failure.
                var bds = (BarDataSeries)mProvider.Data;
                if (bds.IsEmpty)
                    return;

                // MinValue makes the first bar open a new session, unless that bar's TradeDate is
                // itself DateTime.MinValue.
                DateTime dt = DateTime.MinValue;
                int i = 0;
                double cummvoprc = 0.0;
                double cummvo = 0.0;
                double cummstd = 0.0;
                int vwapIndex = 0;
                if (startpt != null)
                {
                    i = startpt.DataIndex;
                    // Taking the resumed bar's own trade date sends it through the else branch.
                    // For a first-of-session point the stored totals are zero, so that branch
                    // gives vwap = price and stddev = 0, the same as before.
                    dt = bds[i].TradeDate;
                    cummvoprc = startpt.CummVoPrc;
                    cummvo = startpt.CummVo;
                    cummstd = startpt.CummStd;
                    vwapIndex = startpt.VWAPIndex;
                }

                for (; i < bds.Count; i++)
                {
                    IBarDataPoint bar = bds[i];
                    double price = GetBarPrice(bar);
                    // A change of trade date restarts the totals, so each session's VWAP covers
                    // only its own bars.
                    if (bar.TradeDate != dt)
                    {
                        dt = bar.TradeDate;
                        double vwap = price;
                        // Always zero, because a session's first point has only one price.
                        double stddev = price - vwap;
                        // The totals and index are stored as zero, so resuming from this point
                        // treats it as a session start again.
                        mData.AddDataPoint(new VWAPValue(bar.Time, vwap, stddev, 0, 0.0, 0.0, 0.0, i));

                        // From here on the totals include the current bar and are used by the next
                        // bar.
                        cummvoprc = price * bar.Volume;
                        cummvo = bar.Volume;
                        cummstd = Math.Pow((price - vwap), 2.0);
                        vwapIndex = 1;
                    }
                    else
                    {
                        // Example: the first bar has price 10 and volume 100, giving totals 1000
                        // and 100. A second bar with price 12 and volume 300 gives (1000 + 3600) /
                        // (100 + 300) = 11.5.
                        double vwap = (cummvoprc + (price * bar.Volume)) / (cummvo + bar.Volume);
                        // The result is the root of the mean squared gap between each bar's price
                        // and the VWAP at that bar, over vwapIndex + 1 bars. Continuing the
                        // example: sqrt((0 + 0.25) / 2) ≈ 0.354.
                        double stddev = Math.Sqrt((cummstd + Math.Pow((price - vwap), 2.0)) / (vwapIndex + 1));
                        // The stored totals exclude the current bar, so Update can recompute this
                        // bar from them.
                        mData.AddDataPoint(new VWAPValue(bar.Time, vwap, stddev, vwapIndex, cummvoprc, cummvo, cummstd, i));

                        cummvoprc += (price * bar.Volume);
                        cummvo += bar.Volume;
                        cummstd += Math.Pow((price - vwap), 2.0);
                        vwapIndex++;
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("BarVWAP.ComputeVWAP(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        private void ComputeAnchoredVWAP(VWAPValue startpt)
        {
            mData.BeginUpdate();
            try
            {
                var bds = (BarDataSeries)mProvider.Data;
                if (bds.IsEmpty)
                    return;

                int i = 0;
                double cummvoprc = 0.0;
                double cummvo = 0.0;
                double cummstd = 0.0;
                int vwapIndex = 0;
                if (startpt != null)
                {
                    i = startpt.DataIndex;
                    cummvoprc = startpt.CummVoPrc;
                    cummvo = startpt.CummVo;
                    cummstd = startpt.CummStd;
                    vwapIndex = startpt.VWAPIndex;
                }
                else if (mAnchorPoint != null)
                {
                    // The scan starts at the bar nearest the anchor. That bar may lie before the
                    // anchor, in which case the time check below skips it.
                    var anchor = bds.GetNearestBar(mAnchorPoint.Value);
                    i = bds.IndexOf(anchor);
                }

                for (; i < bds.Count; i++)
                {
                    IBarDataPoint bar = bds[i];
                    // Bars before the anchor produce no point and leave the totals untouched.
                    if (bar.Time >= mAnchorPoint.Value)
                    {
                        double price = GetBarPrice(bar);
                        // A vwapIndex of zero means no bar has been counted since the anchor.
                        if (vwapIndex == 0)
                        {
                            double vwap = price;
                            double stddev = price - vwap;
                            // The point is stored with vwapIndex 0, so resuming from it re-enters
                            // this branch and gives the same value.
                            mData.AddDataPoint(new VWAPValue(bar.Time, vwap, stddev, vwapIndex, 0.0, 0.0, 0.0, i));

                            cummvoprc = price * bar.Volume;
                            cummvo = bar.Volume;
                            cummstd = Math.Pow((price - vwap), 2.0);
                            vwapIndex = 1;
                        }
                        else
                        {
                            double vwap = (cummvoprc + (price * bar.Volume)) / (cummvo + bar.Volume);
                            double stddev = Math.Sqrt((cummstd + Math.Pow((price - vwap), 2.0)) / (vwapIndex + 1));
                            mData.AddDataPoint(new VWAPValue(bar.Time, vwap, stddev, vwapIndex, cummvoprc, cummvo, cummstd, i));

                            cummvoprc += (price * bar.Volume);
                            cummvo += bar.Volume;
                            cummstd += Math.Pow((price - vwap), 2.0);
                            vwapIndex++;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("BarVWAP.ComputeAnchoredVWAP(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        private double GetBarPrice(IDataSourceValue bar)
        {
            // The close is read for every price type, because Closing, Typical, Weighted and the
            // default case all use it.
            double priceC = (double)mCloseField.GetFieldValue(bar);
            double price = priceC;
            switch (mPriceType)
            {
                case MAPriceType.Opening:
                    price = (double)mOpenField.GetFieldValue(bar);
                    break;
                case MAPriceType.High:
                    price = (double)mHighField.GetFieldValue(bar);
                    break;
                case MAPriceType.Low:
                    price = (double)mLowField.GetFieldValue(bar);
                    break;
                case MAPriceType.Closing:
                    price = priceC;
                    break;
                case MAPriceType.Average:
                    // Example: with high 12, low 8 and close 11, Average gives 10, Typical gives
                    // 31/3 ≈ 10.33, and Weighted gives (12 + 8 + 11 + 11) / 4 = 10.5.
                    price = ((double)mHighField.GetFieldValue(bar) + (double)mLowField.GetFieldValue(bar)) / 2.0;
                    break;
                case MAPriceType.Typical:
                    price = ((double)mHighField.GetFieldValue(bar) + (double)mLowField.GetFieldValue(bar) + priceC) / 3.0;
                    break;
                case MAPriceType.Weighted:
                    price = ((double)mHighField.GetFieldValue(bar) + (double)mLowField.GetFieldValue(bar) + priceC + priceC) / 4.0;
                    break;

            }

            return price;
        }

        public IEnumerator GetEnumerator()
        {
            return mData.GetEnumerator();
        }

        #region Declarations

        public DataDefinition DataDefinition { get { return DataDef; } }

        public IDataSource Data { get { return mData; } }

        /// <summary>
        /// One output point. It holds the VWAP and deviation for a bar, plus the totals from before
        /// that bar, which let Update resume without rescanning earlier bars.
        /// </summary>
        public class VWAPValue : IDataPointValue, IDataPoint, IDataSourceValue
        {
            private readonly DateTime mTime;
            public readonly double VWAP;
            public readonly double StdDev;
            public readonly int VWAPIndex;
            public readonly double CummVoPrc;
            public readonly double CummVo;
            public readonly double CummStd;
            /// <summary>
            /// Index of the source bar in the provider's BarDataSeries; it is the index where
            /// Compute restarts.
            /// </summary>
            public readonly int DataIndex;

            public VWAPValue(DateTime time, double vwap, double stddev, int vwapindex, double cummvoprc, double cumvo, double cummstd, int idx)
            {
                mTime = time;
                VWAP = vwap;
                StdDev = stddev;
                VWAPIndex = vwapindex;
                CummVoPrc = cummvoprc;
                CummVo = cumvo;
                CummStd = cummstd;
                DataIndex = idx;
            }

            public double Value { get { return VWAP; } }
            public DateTime Time { get { return mTime; } }
            /// <summary>
            /// The untyped Value returns the point object itself, while the typed Value returns the
            /// VWAP number.
            /// </summary>
            object IDataSourceValue.Value { get { return this; } }
        }

        #endregion

        #region Data Def

        static BarVWAP()
        {
            // The static definition describes the VWAP and STDDEV output fields, each read from a
            // VWAPValue by its lambda.
            DataDef = new DataDefinition("VWAP", typeof(VWAPValue));
            DataDef.AddDataField(new DataField<VWAPValue, double>("VWAP", (v) => v.VWAP, true, "{0:N0}", true, true));
            DataDef.AddDataField(new DataField<VWAPValue, double>("STDDEV", (v) => v.StdDev, false, "{0:N0}", true, true));
        }

        #endregion
    }
}
