/*
 * Exposes a chart TradeDateDataPoint through the plug-in ITradeDate interface. It gives the trade
 * date plus the start and end of the point's time range, read from the wrapped point on each
 * access.
 */
using DALLEDEX.Plugin.Chart;
using DALLEDEX.T4Chart.ChartData;
using System;

namespace DALLEDEX.T4Chart.Studies.Plugin
{
	internal class PluginMarketTradeDate : DALLEDEX.Plugin.Chart.ITradeDate
    {
        private TradeDateDataPoint mTradeDate;

        public PluginMarketTradeDate(TradeDateDataPoint tradeDate)
        {
            mTradeDate = tradeDate;
        }

        public DateTime TradeDate
        {
            get { return mTradeDate.TradeDate; }
        }

		public DateTime StartDateTime
		{
			get { return mTradeDate.TimeRange.StartTime; }
		}

		public DateTime EndDateTime
		{
			get { return mTradeDate.TimeRange.EndTime; }
		}
	}
}
