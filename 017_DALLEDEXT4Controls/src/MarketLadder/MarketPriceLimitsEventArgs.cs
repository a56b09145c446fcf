/*
 * Event data with optional high and low price limits; only code in this assembly can construct it,
 * but any holder can set the limits.
 */
using System;

namespace DALLEDEX.T4Controls.MarketLadder
{
	public class MarketPriceLimitsEventArgs : EventArgs
	{
		#region Fields

		/// <summary>
		/// Both limits stay null until assigned through the public setters.
		/// </summary>
		private double? mHighLimit = null;
		private double? mLowLimit = null;

		#endregion
		#region Constructors

		internal MarketPriceLimitsEventArgs() {}

		#endregion
		#region Properties

		public double? HighLimit
		{
			get { return mHighLimit; }
			set { mHighLimit = value; }
		}
		public double? LowLimit
		{
			get { return mLowLimit; }
			set { mLowLimit = value; }
		}

		#endregion
	}
}
