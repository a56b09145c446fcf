using System;

namespace DALLEDEX.T4Chart.ChartData
{
    /// <summary>
    /// A tick data point.
    /// 
    /// Represents the price and volume of a trade as well 
    /// as the time the trade occurred and which side was a 
    /// aggressive party, bid or offer.
    /// </summary>
    public sealed class TickDataPoint : IDataPoint
    {
        /// <summary>
        /// All fields are readonly, so a tick cannot change after construction and can be shared
        /// between series.
        /// </summary>
        private readonly DateTime mTradeDate;
        private readonly DateTime mTime;
        private readonly Price mPrice;
        private readonly int mVolume;
        private readonly BidOffer mSide;
        private readonly object mTag;
        private readonly bool mIsLive;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="time">The time the tick occurred.</param>
        /// <param name="price">The price of the tick.</param>
        /// <param name="volume">The volume of the tick.</param>
        /// <param name="side">The side of the tick (bid, offer, none)</param>
        /// <param name="tradedate">The trade date of the tick (optional).</param>
        /// <param name="tag">An optional tag value.</param>
        /// <param name="islive">The flag indicating whether the TickDataPoint is a live ("real-time") or non-live TickDataPoint.</param>
        public TickDataPoint(DateTime time, Price price, int volume, TradeSide side, DateTime tradedate, object tag, bool islive)
        {
            mTradeDate = tradedate;
            mTime = time;
            mPrice = price;
            mVolume = volume;
            // TradeSide is mapped onto BidOffer once here so only one side type is stored; any
            // value other than Bid or Offer becomes None.
            switch (side)
            {
                case TradeSide.Bid:
                    mSide = BidOffer.Bid;
                    break;
                case TradeSide.Offer:
                    mSide = BidOffer.Offer;
                    break;
                default:
                    mSide = BidOffer.None;
                    break;
            }
            mTag = tag;
            mIsLive = islive;
        }
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="time">The time the tick occurred.</param>
        /// <param name="price">The price of the tick.</param>
        /// <param name="volume">The volume of the tick.</param>
        /// <param name="side">The side of the tick (bid, offer, none)</param>
        /// <param name="tradedate">The trade date of the tick (optional).</param>
        /// <param name="tag">An optional tag value.</param>
        /// <param name="islive">The flag indicating whether the TickDataPoint is a live ("real-time") or non-live TickDataPoint.</param>
        public TickDataPoint(DateTime time, Price price, int volume, BidOffer side, DateTime tradedate, object tag, bool islive)
        {
            mTradeDate = tradedate;
            mTime = time;
            mPrice = price;
            mVolume = volume;
            // The BidOffer value is stored unchanged, so a value outside Bid and Offer is kept as
            // is here, while the Side getter still reports it as None.
            mSide = side;
            mTag = tag;
            mIsLive = islive;
        }

        /// <summary>
        /// Get the trade date of the tick.
        /// </summary>
        public DateTime TradeDate
        {
            get
            {
                return mTradeDate;
            }
        }

        /// <summary>
        /// Get the time the tick occurred.
        /// </summary>
        public DateTime Time
        {
            get
            {
                return mTime;
            }
        }

        /// <summary>
        /// Get the price of the tick.
        /// </summary>
        public Price Price
        {
            get
            {
                return mPrice;
            }
        }

        /// <summary>
        /// Get the price of the tick (as a double).
        /// </summary>
        public double TickPrice
        {
            get
            {
                // Price is converted through decimal before becoming a double, so very precise
                // prices may lose digits in the double value used for plotting.
                return Convert.ToDouble((decimal)mPrice);
            }
        }

        /// <summary>
        /// Get the volume of the tick.
        /// </summary>
        public int Volume
        {
            get
            {
                return mVolume;
            }
        }

        /// <summary>
        /// Get the side of the tick.
        /// </summary>
        public TradeSide Side
        {
            get
            {
                // Maps the stored BidOffer back to TradeSide; every value other than Bid or Offer
                // reads as None, which keeps both constructors consistent for callers of Side.
                switch (mSide)
                {
                    case BidOffer.Bid:
                        return TradeSide.Bid;
                    case BidOffer.Offer:
                        return TradeSide.Offer;
                    default:
                        return TradeSide.None;
                }
            }
        }

        /// <summary>
        /// Get the side of the tick.
        /// </summary>
        public BidOffer Side2
        {
            get
            {
                return mSide;
            }
        }

        /// <summary>
        /// Get the tag value of the tick (if any).
        /// </summary>
        public object Tag
        {
            get
            {
                return mTag;
            }
        }

        /// <summary>
        /// Gets a value indicating whether the TickDataPoint is a live ("real-time") or non-live TickDataPoint.
        /// </summary>
        public bool IsLive
        {
            get
            {
                return mIsLive;
            }
        }

        /// <summary>
        /// Get the largest value of the tick.
        /// </summary>
        public double LargestValue {  get { return TickPrice; } }

        /// <summary>
        /// Get the smallest value of the tick.
        /// </summary>
        public double SmallestValue { get { return TickPrice; } }

        /// <summary>
        /// The trade date prints without a time because only the day matters for it, while the tick
        /// time uses a 24-hour clock.
        /// </summary>
        public override string ToString()
        {
            return String.Format("Trade Date: {0:MM/dd/yy}, Time: {1:MM/dd/yy HH:mm:ss}, Price: {2}, Volume: {3}, Side: {4}, IsLive: {5}", TradeDate, Time, Price, Volume, Side, IsLive);
        }
    }
}
