/*
 * Holds one bar of prices, volumes, bid/offer splits and trade counts, so it can be used as an
 * IBarDataPoint. It is also an IDataSourceValue whose Value is the point itself. Time, TradeDate
 * and Tag are fixed at construction. CloseTime, every price, volume and count, and IsLive stay
 * writable, so the bar can be updated in place after it is created.
 */
using System;

using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.ChartData
{
    internal sealed class LiveBarDataPoint : IBarDataPoint, IDataSourceValue
    {
        private readonly DateTime mTime;
        private DateTime          mCloseTime;
        private readonly DateTime mTradeDate;
        private readonly object   mTag;

        /// <summary>
        /// The setters accept any values, so keeping Low at or below Open and Close, and High at or
        /// above them, is left to whoever updates the bar.
        /// </summary>
        private double mOpenTicks, mHighTicks, mLowTicks, mCloseTicks;
        private int mVolume, mVolumeAtBid, mVolumeAtOffer;
        private int mTrades, mTradesAtBid, mTradesAtOffer;
        /// <summary>
        /// The true default never shows, because the constructor always overwrites it with islive.
        /// </summary>
        private bool mIsLive = true;

        #region Constructors
        /// <summary>
        /// Copies every argument straight into its field without validation. The bid and offer
        /// parts of volume and trades are not checked against their totals.
        /// </summary>
        public LiveBarDataPoint(
                        DateTime time, DateTime closetime,
                        double open, double high, double low, double close,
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

		public DateTime Time {
			get { return mTime; }
		}

		/// <summary>
		/// CloseTime is writable while Time is not, so a live bar can move its end time forward
		/// while keeping its start.
		/// </summary>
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
        /// Builds a one-line text of every field. TradeDate prints as MM/dd/yy and Time prints to
        /// milliseconds. The trade counts are read from the fields directly, and the properties
        /// used for the other values return those same fields.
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
		/// Returns the point itself rather than a single number, so a data-source consumer receives
		/// the whole bar.
		/// </summary>
		public object Value {
			get { return this; }
		}

		#endregion
	}
}
