using System;
using System.Collections.Generic;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Scales
{
    /// <summary>
    /// Class to maintain trade date bars which are plotted as an overlay. You may have more dates than will fit on
    /// the screen so we need a mapping data structure to related date to screen position.
    /// </summary>
    internal class TradeDateScale
    {
        /// <summary>
        /// Pairs a trade date with its horizontal span; ordered and looked up by trade date time.
        /// </summary>
        private class TradeDatePosition : IComparable, IDataPoint
        {
            public readonly TradeDateDataPoint TradeDate;
            public readonly Range<float> PlotRange;
            
            public TradeDatePosition(TradeDateDataPoint td, Range<float> plotrange)
            {
                TradeDate = td;
                PlotRange = plotrange;
            }

            public int CompareTo(object obj)
            {
                TradeDatePosition tdp = obj as TradeDatePosition;
                if (tdp != null)
                    return TradeDate.Time.CompareTo(tdp.TradeDate.Time);
                else
                    return 1;
            }
                        
            public DateTime Time { get { return TradeDate.Time; } }

            public override string ToString()
            {
                return string.Format("{0:MM/dd/yyyy}:{1}", TradeDate, PlotRange);
            }
        }

        private TreeSet<TradeDatePosition> mTradeDatePositions; // data will get us the label or symbol, pos the position
        float mAvgW = 0.0f;

        public TradeDateScale (BarDataSeries ser, TimeScale tscale)
        {
            mTradeDatePositions = new TreeSet<TradeDatePosition>(new DataPointComparer<TradeDatePosition>());
            Initialize(ser, tscale);
        }

        /// <summary>
        /// Returns the start position of a trade date or null if it doesn't exist
        /// </summary>
        public float? GetTradeDatePosition(DateTime tradeDate)
        {
            // FindClosestItem may return a neighbouring trade date rather than an exact match.
            TradeDatePosition tdp = mTradeDatePositions.FindClosestItem(tradeDate);
            if (tdp != null)
                return tdp.PlotRange.Start;
            return null;
        }
        
        public Range<float> GetTradeDatePositionsRange(DateTime tradeDate)
        {
            TradeDatePosition tdp = mTradeDatePositions.FindClosestItem(tradeDate);
            if (tdp != null)
                return tdp.PlotRange;
            return Range<float>.Empty;
        }

        public Range<float> GetTradeDateRangePositionRange(Range<DateTime> tradeDates)
        {
            // Each end is looked up separately; the result joins whichever ends were found, or
            // stays Empty if neither was.
            TradeDatePosition start = mTradeDatePositions.FindClosestItem(tradeDates.Start);
            TradeDatePosition end = mTradeDatePositions.FindClosestItem(tradeDates.End);

            Range<float> result = Range<float>.Empty;
            if (start != null) result = result.Expanded(start.PlotRange);
            if (end != null) result = result.Expanded(end.PlotRange);
            return result;
        }

        /// <summary>
        /// Mean pixel width of every trade date except the last; stays 0 with one date or none.
        /// </summary>
        public float AvergeWidth
        {
            get
            {
                return mAvgW;
            }
        }


        /// <summary>
        /// Spans touch: each boundary moves to the midpoint of the gap between neighbouring dates,
        /// so every x between the first start and the end belongs to a date.
        /// </summary>
        private void Initialize(BarDataSeries series, TimeScale tscale)
        {
          
            if (series != null)
            {
                List<TradeDateDataPoint> dp = new List<TradeDateDataPoint>(series.TradeDates);
                float avgw = 0.0f;
                for (int i = 0; i < dp.Count; ++i)
                {
                    DateTime start = dp[i].TimeRange.StartTime;
                    DateTime end = dp[i].TimeRange.EndTime;
                    if (i > 0) // half way between the boundaries
                    {
                        // Negative half of the gap moves the start back, e.g. prior end 16:00 and
                        // this start 18:00 gives 17:00.
                        start = start.AddTicks(start.Subtract(dp[i-1].TimeRange.EndTime).Ticks / -2);
                    }
                    if (i < dp.Count-1)
                    {
                        TimeSpan ts = dp[i+1].TimeRange.StartTime.Subtract(end);
                        end = end.AddTicks(ts.Ticks / 2);
                    }

                    float startx = tscale.GetTimePosition(start);
                    float endx = tscale.GetTimePosition(end);
                    if (i == dp.Count - 1)
                    {
                        // The last span is open-ended, so it is left out of the average.
                        endx = float.MaxValue; // to avoid precision problems for the last data point that can hide the last bar
                    }
                    else
                    {
                        // compute the running average width of the trade dates
                        float fi = (float)i;
                        // Incremental mean over the spans so far, e.g. average 10 over 2 spans
                        // plus a new width 16 gives (16+2*10)/3=12.
                        avgw = ((endx - startx) + fi * avgw) / (fi + 1.0f);
                    }
                    mTradeDatePositions.Add(new TradeDatePosition(dp[i], new Range<float>(startx, endx)));
                }
                mAvgW = avgw;
            }
        }

    }
}
