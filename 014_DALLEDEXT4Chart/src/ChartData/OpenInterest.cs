/*
 * Holds an immutable open-interest reading for a trade date and time. It is exposed as a number
 * through the public Value and, through the explicit IDataSourceValue.Value, as the object itself.
 */
using System;

using DALLEDEX.T4Chart.DataProvider;

namespace DALLEDEX.T4Chart.ChartData
{
    public sealed class OpenInterest : IDataPointValue, IDataSourceValue
    {
        /// <summary>
        /// Shared placeholder with both dates at DateTime.MaxValue and a value of 0, so by time it
        /// sorts after any real reading.
        /// </summary>
        public static OpenInterest Empty = new OpenInterest(DateTime.MaxValue, DateTime.MaxValue, 0);

        private readonly DateTime mTradeDate;
        private readonly DateTime mTime;
        private readonly double mOpenInterest;

        public OpenInterest(DateTime tradedate, DateTime time, double oi)
        {
            mTradeDate = tradedate;
            mTime = time;
            mOpenInterest = oi;
        }

        public DateTime TradeDate
        {
            get { return mTradeDate; }
        }

        public DateTime Time
        {
            get { return mTime; }
        }

        public double Value
        {
            get { return mOpenInterest; }
        }

		#region IDataSourceValue Members

		/// <summary>
		/// Explicit implementation: through an IDataSourceValue reference, Value yields this
		/// object, while the public Value yields the number.
		/// </summary>
		object IDataSourceValue.Value {
			get { return this; }
		}

		#endregion

		public override string ToString()
        {
            return String.Format("OpenInterest - TradeDate: {0:MM/dd/yyyy}, Time: {1:MM/dd/yyyy HH:mm}, Open Interest: {2}",
                                 this.TradeDate, this.mTime, this.mOpenInterest);
        }
    }
}
