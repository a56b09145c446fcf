using System;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.MarketData
{
	/// <summary>
	/// Market Open Interest event argument.
	/// </summary>
	public class MarketOpenInterestEventArgs : EventArgs
	{
		/// <summary>
		/// Carries a single open-interest value for subscribers of MarketOpenInterest.
		/// </summary>
		public readonly OpenInterest OpenInterest;

		public MarketOpenInterestEventArgs(OpenInterest oi)
		{
			OpenInterest = oi;
		}
	}
}
