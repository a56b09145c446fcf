/*
 * Records, as an immutable IDataPoint, that the market switched to a given MarketMode at a given
 * time.
 */
using System;

namespace DALLEDEX.T4Chart.ChartData
{
    public class MarketModeChange : IDataPoint
    {
        /// <summary>
        /// This is a public readonly field, not a property. The two-argument constructor leaves it
        /// at default(DateTime), and ToString then prints that default.
        /// </summary>
        public readonly DateTime TradeDate;
        private readonly DateTime mTime;
        private readonly MarketMode mMode;

        public MarketModeChange(DateTime time, MarketMode mode)
        {
            mTime = time;
            mMode = mode;
        }

        public MarketModeChange(DateTime tradedate, DateTime time, MarketMode mode)
        {
            this.TradeDate = tradedate;
            mTime = time;
            mMode = mode;
        }

        public DateTime Time
        {
            get { return mTime; }
        }

        public MarketMode Mode
        {
            get { return mMode; }
        }

        public override string ToString()
        {
            return String.Format("MarketModeChange - TradeDate: {0:MM/dd/yyyy}, " +
                                 "Time: {1:MM/dd/yyyy HH:mm}, Mode: {2}",
                                 this.TradeDate, mTime, mMode);
        }
    }
}
