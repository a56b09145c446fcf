/*
 * Holds a live bar that carries two price sets. One is the displayed open, high, low and close;
 * the other is a separate base set exposed as OpenBase through CloseBase. Both sets, the volumes,
 * the counts, CloseTime and IsLive are writable, while Time, TradeDate and Tag are fixed at
 * construction. BaseDataPoint rebuilds a LiveBarDataPoint from the base prices plus this point's
 * times, volumes, counts, tag and live flag, so code that needs the base set can treat it as an
 * ordinary bar. Nothing here derives one set from the other.
 */
using System;

using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Chart.ChartData
{
    internal sealed class LiveHeikinAshiDataPoint : IBarDataPoint, IDataSourceValue
    {
        private readonly DateTime mTime;
        private DateTime          mCloseTime;
        private readonly DateTime mTradeDate;
        private readonly object   mTag;

        private double mOpenTicks, mHighTicks, mLowTicks, mCloseTicks;
        /// <summary>
        /// Second price set, kept apart from the values that Open, High, Low and Close return. An
        /// update that changes one set leaves the other as it was.
        /// </summary>
        private double mOpenTicksBase, mHighTicksBase, mLowTicksBase, mCloseTicksBase;
        private int mVolume, mVolumeAtBid, mVolumeAtOffer;
        private int mTrades, mTradesAtBid, mTradesAtOffer;
        private bool mIsLive = true;

        #region Constructors
        /// <summary>
        /// Displayed prices come first and base prices second, each in open, high, low, close
        /// order. Swapping the two groups would still compile but would exchange the sets.
        /// </summary>
        public LiveHeikinAshiDataPoint(
                        DateTime time, DateTime closetime,
                        double open, double high, double low, double close,
                        double openbase, double highbase, double lowbase, double closebase,
                        int volume, int bidvolume, int offervolume,
                        int tradecount, int bidtrades, int offertrades,
                        DateTime tradedate, object tag, bool islive
                        )
        {
            mTime = time;
            mCloseTime = closetime;
            mOpenTicks = open;
            mHighTicks = high;
            mLowTicks = low;
            mCloseTicks = close;

            mOpenTicksBase = openbase;
            mHighTicksBase = highbase;
            mLowTicksBase = lowbase;
            mCloseTicksBase = closebase;

            mVolume = volume;
            mVolumeAtBid = bidvolume;
            mVolumeAtOffer = offervolume;

            mTrades = tradecount;
            mTradesAtBid = bidtrades;
            mTradesAtOffer = offertrades;

            mIsLive = islive;

            mTradeDate = tradedate;
            mTag = tag;
        }
        #endregion Constructors

        /// <summary>
        /// Builds a new LiveBarDataPoint on every read, so edits to the returned bar never reach
        /// this point, and later edits here are not seen by an earlier copy. With OpenBase 100 and
        /// Open 101, BaseDataPoint.Open is 100 while Open stays 101.
        /// </summary>
        public LiveBarDataPoint BaseDataPoint {
            get { return new LiveBarDataPoint(mTime, mCloseTime,
                                              mOpenTicksBase, mHighTicksBase, mLowTicksBase, mCloseTicksBase,
                                              mVolume, mVolumeAtBid, mVolumeAtOffer,
                                              mTrades, mTradesAtBid, mTradesAtOffer,
                                              mTradeDate, mTag, mIsLive); }
            }

		public DateTime Time {
			get { return mTime; }
		}

		public DateTime CloseTime {
			get { return mCloseTime; }
			set { mCloseTime = value; }
		}

        public DateTime TradeDate
        {
            get { return mTradeDate; }
        }

        public object Tag
        {
            get { return mTag; }
        }

        public bool IsLive {
	        get { return mIsLive; }
	        set { mIsLive = value; }
        }

        /// <summary>
        /// Returns the displayed open, not OpenBase. IBarDataPoint consumers such as GetBarPrice
        /// see only this set.
        /// </summary>
        public double Open {
            get { return mOpenTicks; }
            set { mOpenTicks = value; }
        }

        public double High {
            get { return mHighTicks; }
            set { mHighTicks = value; }
        }

        public double Low {
            get { return mLowTicks; }
            set { mLowTicks = value; }
        }

        public double Close {
            get { return mCloseTicks; }
            set { mCloseTicks = value; }
        }

        public double OpenBase {
            get { return mOpenTicksBase; }
            set { mOpenTicksBase = value; }
        }

        public double HighBase {
            get { return mHighTicksBase; }
            set { mHighTicksBase = value; }
        }

        public double LowBase {
            get { return mLowTicksBase; }
            set { mLowTicksBase = value; }
        }

        public double CloseBase {
            get { return mCloseTicksBase; }
            set { mCloseTicksBase = value; }
        }

        public int Volume {
            get { return mVolume; }
            set { mVolume = value; }
        }

        public int VolumeAtBid {
            get { return mVolumeAtBid; }
            set { mVolumeAtBid = value; }
        }

        public int VolumeAtOffer {
            get { return mVolumeAtOffer; }
            set { mVolumeAtOffer = value; }
        }

        public int Trades
        {
	        get { return mTrades; }
	        set { mTrades = value; }
        }

        public int TradesAtBid
        {
	        get { return mTradesAtBid; }
	        set { mTradesAtBid = value; }
        }

        public int TradesAtOffer {
	        get { return mTradesAtOffer; }
	        set { mTradesAtOffer = value; }
        }

        /// <summary>
        /// Prints only the displayed prices; the base set does not appear in this text.
        /// </summary>
        public override string ToString()
        {
            return String.Format("({0}) Trade Date: {1:MM/dd/yy}, " +
                                 "Time: {2:MM/dd/yyyy HH:mm:ss.fff}, " +
            	                 "Open: {3}, High: {4}, " +
                                 "Low: {5}, Close: {6}, Volume: {7} " +
                                 "(bid: {8}/offer: {9}), TradeCount: {10} " +
                                 "(bid: {11}/offer: {12}), IsLive: {13}",
                                 this.GetType().Name, this.TradeDate, this.Time,
                                 this.Open, this.High,
                                 this.Low, this.Close, this.Volume,
                                 this.VolumeAtBid, this.VolumeAtOffer,
                                 mTrades, mTradesAtBid, mTradesAtOffer,
                                 this.IsLive
                                 );
        }

		#region IDataSourceValue Members

		/// <summary>
		/// Returns the point itself, so a consumer holding it can still reach the base set through
		/// BaseDataPoint.
		/// </summary>
		public object Value {
			get { return this; }
		}

		#endregion
	}
}
