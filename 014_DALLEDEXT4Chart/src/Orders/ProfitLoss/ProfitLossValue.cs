/*
 * Immutable time-stamped profit or loss amount that exposes itself as a chart data point, with the
 * data-source value returning this object.
 */
using System;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Orders.ProfitLoss
{
	class ProfitLossValue : IDataPointValue, IDataPoint
	{
	    object DALLEDEX.T4Chart.DataProvider.IDataSourceValue.Value { get { return this; } }
		private readonly DateTime mTime;
		private readonly double mProfitLoss;

		public ProfitLossValue(DateTime time, double pl)
		{
			mTime = time;
			mProfitLoss = pl;
		}

		public double Value { get { return mProfitLoss; } }

		public DateTime Time { get { return mTime; } }
	}
}
