using System;

namespace DALLEDEX.T4Chart.ChartData
{
    /// <summary>
    /// Defines a TradeDateDataPoint, which encapsulates a trade date and time range
    /// and can be used to index IDataSeries instances.
    /// </summary>
    internal class TradeDateDataPoint : IDataPoint
    {
        /// <summary>
        /// The trade date is the point's key, and Time returns it, so a search by time over these
        /// points compares trade dates, not times inside the range.
        /// </summary>
        private DateTime mTradeDate;
        private TimeRange mTimeRange;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="tradedate">The trade date for the TradeDateDataPoint.</param>
        /// <param name="timerange">The time range for the TradeDateDataPoint.</param>
        public TradeDateDataPoint(DateTime tradedate, TimeRange timerange)
        {
            mTradeDate = tradedate;
            mTimeRange = timerange;
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="tradedate">The trade date for the TradeDateDataPoint.</param>
        /// <param name="time">The time for the TradeDateDataPoint.</param>
        public TradeDateDataPoint(DateTime tradedate, DateTime time)
        {
            mTradeDate = tradedate;
            // A single time gives a zero-length range that begins and ends at that time.
            mTimeRange = new TimeRange(time, time);
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="tradedate">The trade date for the TradeDateDataPoint.</param>
        public TradeDateDataPoint(DateTime tradedate)
        {
            mTradeDate = tradedate;
            // Starts with a default range that the first call to Expand grows.
            mTimeRange = new TimeRange();
        }

        /// <summary>
        /// Get the time of the TradeDateDataPoint.
        /// </summary>
        public DateTime Time
        {
            get
            {
                return mTradeDate;
            }
        }

        /// <summary>
        /// Expand the time range.
        /// </summary>
        /// <param name="time">The time to expand to.</param>
        public void Expand(DateTime time)
        {
            // Expanded returns a new range that is stored back, so each call can only widen the
            // stored span.
            mTimeRange = mTimeRange.Expanded(time);
        }

        /// <summary>
        /// Get the trade date.
        /// </summary>
        public DateTime TradeDate
        {
            get
            {
                return mTradeDate;
            }
        }

        /// <summary>
        /// Get or set the time range.
        /// </summary>
        public TimeRange TimeRange
        {
            get
            {
                return mTimeRange;
            }
            set
            {
                mTimeRange = value;
            }
        }

        public override string ToString()
        {
            // This uses a 12-hour clock with no AM or PM marker, so a morning time and an evening
            // time print the same.
            return String.Format("Trade Date: {0:MM/dd/yy}, Time Range: {1:MM/dd/yy hh:mm:ss} - {2:MM/dd/yy hh:mm:ss}", mTradeDate, mTimeRange.StartTime, mTimeRange.EndTime);
        }
    }
}
