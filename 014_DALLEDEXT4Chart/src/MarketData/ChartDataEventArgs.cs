/*
 * Carries the outcome of one chart data request: its status, whether the market lacked permission,
 * the processing time, the requested and processed date ranges, and how many trade dates were
 * processed. Bars, trades, TPOs, mode changes, settlements and open interest ride along in six
 * lists that start empty and are exposed only as ICollection, so whoever receives the args fills
 * or reads them through Add and enumeration.
 */
using System.Collections.Generic;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketProfile;

namespace DALLEDEX.T4Chart.MarketData
{
	/// <summary>
	/// Chart data request event argument.
	/// </summary>
	public class ChartDataEventArgs
	{
		public readonly DataRequestStatus ChartDataRequestStatus;
		public readonly bool IsNotPermissioned;
		public readonly decimal TotalProcessTime;

		public readonly DateRange
			DatesRequested;
		
		public readonly DateRange
			DatesProcessed;
		
		/// <summary>
		/// Count of trade dates actually covered, which can differ from the span of DatesRequested.
		/// </summary>
		public readonly int
			TradeDatesProcessed;

		/// <summary>
		/// Each list is created once and never reassigned, so every collection property returns
		/// this same live instance.
		/// </summary>
		private List<IBarDataPoint> mBars = new List<IBarDataPoint>();
		private List<TickDataPoint> mTrades = new List<TickDataPoint>();
		private List<TPO> mTPOs = new List<TPO>();
		private List<MarketModeChange> mModes = new List<MarketModeChange>();
		private List<Settlement> mSettlements = new List<Settlement>();
		private List<OpenInterest> mOpenInterestValues = new List<OpenInterest>();


		public ChartDataEventArgs(DataRequestStatus status, decimal processtime, int daysprocessed,
			DateRange datesrequested, DateRange datesprocessed, bool nopermission)
		{
			ChartDataRequestStatus = status;

			TotalProcessTime = processtime;
					
			TradeDatesProcessed = daysprocessed;

			DatesRequested = datesrequested;

			DatesProcessed = datesprocessed;

			IsNotPermissioned = nopermission;
		}

		/// <summary>
		/// Returns the live list rather than a copy, so items added by one handler are visible to
		/// every later reader of these args.
		/// </summary>
		public ICollection<IBarDataPoint> Bars
		{
			get { return mBars; }
		}

		public ICollection<TickDataPoint> Trades
		{
			get { return mTrades; }
		}

		public ICollection<TPO> TPOs
		{
			get { return mTPOs; }
		}

		public ICollection<MarketModeChange> Modes
		{
			get { return mModes; }
		}

		public ICollection<Settlement> Settlements
		{
			get { return mSettlements; }
		}

		public ICollection<OpenInterest> OpenInterestValues
		{
			get { return mOpenInterestValues; }
		}

	}
}
