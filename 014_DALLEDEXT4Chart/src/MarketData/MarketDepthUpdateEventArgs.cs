/*
 * An event argument that hands handlers one depth snapshot by reference.
 */
using System;

namespace DALLEDEX.T4Chart.MarketData
{
	internal class MarketDepthUpdateEventArgs : EventArgs
	{
		private readonly DepthSnapshot mDepthSnapshot;

		public MarketDepthUpdateEventArgs(DepthSnapshot depth)
		{
			mDepthSnapshot = depth;
		}

		public DepthSnapshot DepthSnapshot
		{
			get { return mDepthSnapshot; }
		}
	}
}
