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

		public MarketState State
		{
			// Mode values above 11 are reported as NA, so a plug-in never receives a state beyond
			// that range.
			get { return ((int) mModeChange.Mode > 11 ? MarketState.NA : mModeChange.Mode); }
		}
	}
}
