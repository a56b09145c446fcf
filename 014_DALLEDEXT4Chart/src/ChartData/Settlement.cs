/*
 * Holds an immutable settlement for a trade date and time. Value and Price return the same stored
 * number, and the explicit IDataSourceValue.Value returns the object itself.
 */
using System;

using DALLEDEX.T4Chart.DataProvider;

namespace DALLEDEX.T4Chart.ChartData
{
    public sealed class Settlement : IDataPointValue, IDataSourceValue
    {
        /// <summary>
        /// Shared placeholder with both dates at DateTime.MaxValue and a price of 0.
        /// </summary>
        public static Settlement Empty = new Settlement(DateTime.MaxValue, DateTime.MaxValue, 0);

        private readonly DateTime mTradeDate;
        private readonly DateTime mTime;
        /// <summary>
        /// Stored exactly as passed. ToString labels it ticks, and no conversion to any other unit
        /// happens in this class.
        /// </summary>
        private readonly double mTicks;

        public Settlement(DateTime tradedate, DateTime time, double ticks)
        {
            mTradeDate = tradedate;
            mTime = time;
            mTicks = ticks;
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
            get { return mTicks; }
        }

        public double Price
        {
            get { return mTicks; }
        }

		#region IDataSourceValue Members

		/// <summary>
		/// Explicit implementation: through an IDataSourceValue reference, Value yields this
		/// object, while the public Value and Price yield the number.
		/// </summary>
		object IDataSourceValue.Value {
			get { return this; }
		}

		#endregion

		public override string ToString()
        {
            return String.Format("Settlement - TradeDate: {0:MM/dd/yyyy}, Time: {1:MM/dd/yyyy HH:mm}, Price (ticks): {2}",
                                 this.TradeDate, this.mTime, this.mTicks);
        }
    }
}
