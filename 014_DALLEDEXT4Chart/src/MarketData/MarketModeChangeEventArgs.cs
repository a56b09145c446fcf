using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.MarketData
{
	/// <summary>
	/// Market Mode change event argument.
	/// </summary>
	public class MarketModeChangeEventArgs
	{
		/// <summary>
		/// Can be null; the profile handler ignores events without a mode.
		/// </summary>
		public readonly MarketModeChange Mode;

		public MarketModeChangeEventArgs(MarketModeChange mode)
		{
			Mode = mode;
		}
	}
}
