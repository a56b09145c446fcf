/*
 * Exposes a chart MarketModeChange through the plug-in IMarketState interface, forwarding trade
 * date and time and translating the mode into the plug-in MarketState enum.
 */
using System;
using DALLEDEX.Plugin;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Studies.Plugin
{
	class PluginMarketState : IMarketState
	{
		private MarketModeChange mModeChange;

		public PluginMarketState(MarketModeChange modeChange)
		{
			mModeChange = modeChange;
		}

		public DateTime TradeDate
		{
			get { return mModeChange.TradeDate; }
		}

		public DateTime Time
		{
			get { return mModeChange.Time; }
		}

		public DALLEDEX.Plugin.MarketState State
		{
			// Mode values above 11 become Undefined; any other value is cast by its integer value,
			// so modes up to 11 keep their number in the plug-in enum.
			get { return ((int) mModeChange.Mode > 11 ? DALLEDEX.Plugin.MarketState.Undefined : (DALLEDEX.Plugin.MarketState)(int) mModeChange.Mode); }
		}
	}
}
