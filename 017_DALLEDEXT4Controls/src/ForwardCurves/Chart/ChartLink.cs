using System;
using System.Collections.Generic;
using System.Linq;

using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Controls.Chart;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.ForwardCurves.Chart
{
    /// <summary>
    /// Synchronizes the price, net change and volume scale ranges of multiple forward curve charts.
    /// 
    /// Charts register by subscribing to ScaleRangesUpdated and are informed when the
    /// synchronized net change range is expanded by another chart.
    /// </summary>
    public class ChartLink
    {
        /// <summary>
        /// Membership comes only from subscribing or unsubscribing to the event. A handler whose
        /// target is not a chart gets events but its chart is never registered.
        /// </summary>
        private List<ForwardCurvePriceChart> mCharts = new List<ForwardCurvePriceChart>();
        private EventHandler<ScaleRangesUpdatedEventArgs> mScaleRangesUpdated;

        public event EventHandler<ScaleRangesUpdatedEventArgs> ScaleRangesUpdated { 
            add { 
                mScaleRangesUpdated += value;
                // This uses the delegate's Target, so lambdas or static handlers never register a
                // chart.
                if (value.Target is ForwardCurvePriceChart)
                {
                    RegisterChart(value.Target as ForwardCurvePriceChart);
                }
            }
            remove { 
                mScaleRangesUpdated -= value;
                if (value.Target is ForwardCurvePriceChart)
                {
                    // Unsubscribing one handler removes the chart, even if that chart still has
                    // other handlers subscribed.
                    UnregisterChart(value.Target as ForwardCurvePriceChart);
                }
            }
        }

        public class ScaleRangesUpdatedEventArgs : EventArgs
        {
            public Range<decimal> SyncPriceRange { get; }
            public Range<decimal> SyncNetChgRange { get; }
            public Range<decimal> SyncVolumeRange { get; }
            public ScaleRangesUpdatedEventArgs(Range<decimal> prc, Range<decimal> netchg, Range<decimal> vol)
            {
                SyncPriceRange = prc;
                SyncNetChgRange = netchg;
                SyncVolumeRange = vol;
            }
        }


        /// <summary>
        /// Each range only grows while it still contains the request. Once it contains a chart's
        /// range it is returned unchanged, so it never shrinks back here.
        /// </summary>
        public Range<decimal> SyncPriceRange = Range<decimal>.Empty;
        public Range<decimal> SyncNetChgRange = Range<decimal>.Empty;
        public Range<decimal> SyncVolumeRange = Range<decimal>.Empty;

        /// <summary>
        /// Gets the synchronized price range for multiple charts to use.
        /// </summary>
        /// <param name="chart"></param>
        /// <param name="rng"></param>
        /// <returns></returns>
        public Range<decimal> GetSynchronizedPriceRange(ForwardCurvePriceChart chart, Range<decimal> rng)
        {
            if (!mCharts.Contains(chart))
            {
                Tracing.ErrorTrace("ChartLink.GetSynchronizedPriceRange(), Chart not registered. {0}", chart.Description);
                // An unregistered chart gets back its own range, unsynchronized.
                return rng;
            }
            else
            {
                // A rebuild happens only when the request falls outside the current range. Other
                // charts then supply their current scale ranges.
                if (!SyncPriceRange.Contains(rng))
                {
                    // Use the given range for this chart and expand it with all other charts.
                    Range<decimal> newrng = Range<decimal>.Empty;
                    foreach (var item in mCharts)
                    {
                        if (item == chart)
                        {
                            newrng = newrng.Expanded(rng);
                        }
                        else
                        {
                            // Other charts supply their stored ranges, which may be Empty if they
                            // have not been scaled yet.
                            newrng = newrng.Expanded(item.ScalePriceRange);
                        }
                    }

                    SyncPriceRange = newrng;
                }

                return SyncPriceRange;
            }
        }

        /// <summary>
        /// Gets the synchronized net change range for multiple charts to use.
        /// </summary>
        /// <param name="chart"></param>
        /// <param name="rng"></param>
        /// <returns></returns>
        public Range<decimal> GetSynchronizedNetChgRange(ForwardCurvePriceChart chart, Range<decimal> rng)
        {
            if (!mCharts.Contains(chart))
            {
                Tracing.ErrorTrace("ChartLink.GetSynchronizedNetChgRange(), Chart not registered. {0}", chart.Description);
                return rng;
            }
            else
            {
                // Logged at info level on every call, including calls that change nothing.
                Tracing.InfoTrace("ChartLink.GetSynchronizedNetChgRange(), [{0}], rng: {1}, SyncNetChgRange: {2}", chart.Description, rng, SyncNetChgRange);

                if (!SyncNetChgRange.Contains(rng))
                {
                    // Use the given range for this chart and expand it with all other charts.
                    Range<decimal> newrng = Range<decimal>.Empty;
                    foreach (var item in mCharts)
                    {
                        if (item == chart)
                        {
                            newrng = newrng.Expanded(rng);
                        }
                        else
                        {
                            newrng = newrng.Expanded(item.ScaleNetChgRange);
                        }
                    }

                    SyncNetChgRange = newrng;
                    Tracing.InfoTrace("ChartLink.GetSynchronizedNetChgRange(), [{0}], Updated SyncNetChgRange: {1}", chart.Description, SyncNetChgRange);

                    // Notify that the ranges have been updated so that additional scaling
                    // can be added if necessary.
                    if (mScaleRangesUpdated != null)
                    {
                        // The event passes the current price and volume ranges, which may be older
                        // than this net change update.
                        var args = new object[] { this, new ScaleRangesUpdatedEventArgs(SyncPriceRange, SyncNetChgRange, SyncVolumeRange) };
                        foreach (var item in mScaleRangesUpdated.GetInvocationList())
                        {
                            // Don't notify the initiator of the change.
                            if (item.Target != chart)
                            {
                                // Handlers are called by reflection, so their exceptions arrive
                                // wrapped in TargetInvocationException. Skipping the initiator
                                // stops a chart from re-entering its own update.
                                item.Method.Invoke(item.Target, args);
                            }
                        }
                    }
                }

                return SyncNetChgRange;
            }
        }

        /// <summary>
        /// Gets the synchronized volume range for multiple charts to use.
        /// </summary>
        /// <param name="chart"></param>
        /// <param name="rng"></param>
        /// <returns></returns>
        public Range<decimal> GetSynchronizedVolumeRange(ForwardCurvePriceChart chart, Range<decimal> rng)
        {
            if (!mCharts.Contains(chart))
            {
                Tracing.ErrorTrace("ChartLink.GetSynchronizedVolumeRange(), Chart not registered. {0}", chart.Description);
                return rng;
            }
            else
            {
                // Volume follows the same rule as price: grow on demand, with no event raised.
                if (!SyncVolumeRange.Contains(rng))
                {
                    // Use the given range for this chart and expand it with all other charts.
                    Range<decimal> newrng = Range<decimal>.Empty;
                    foreach (var item in mCharts)
                    {
                        if (item == chart)
                        {
                            newrng = newrng.Expanded(rng);
                        }
                        else
                        {
                            newrng = newrng.Expanded(item.ScaleVolumeRange);
                        }
                    }

                    SyncVolumeRange = newrng;
                }

                return SyncVolumeRange;
            }
        }

        /// <summary>
        /// Registers a chart with this link.
        /// </summary>
        /// <param name="chart"></param>
        private void RegisterChart(ForwardCurvePriceChart chart)
        {
            // Duplicate subscriptions from one chart leave it registered only once.
            if (mCharts.Contains(chart))
            {
                Tracing.Trace("ChartLink.RegisterChart(), Chart already registered. {0}", chart.Description);
            }
            else mCharts.Add(chart);
        }

        /// <summary>
        /// Removes a chart from this link.
        /// </summary>
        /// <param name="chart"></param>
        private void UnregisterChart(ForwardCurvePriceChart chart)
        {
            if (!mCharts.Contains(chart))
            {
                Tracing.Trace("ChartLink.UnregisterChart(), Chart not registered. {0}", chart.Description);
            }
            else mCharts.Remove(chart);
        }
    }
}
