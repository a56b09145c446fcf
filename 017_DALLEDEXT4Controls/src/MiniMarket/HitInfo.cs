/*
 * Reports the result of a hit test in the mini market: the market's hit cache, the price at the
 * hit and which display areas and price types were struck, each set kept as one combined flags
 * value. The boolean properties each test a single bit of those values, so one hit can lie in
 * several areas and at several price types at once. An instance made with no arguments reports
 * IsEmpty and has no market, a zero price and no flags.
 */
namespace DALLEDEX.T4Controls.MiniMarket
{
    public sealed class HitInfo
    {
        //Members
        private bool mIsEmpty = true;
        private Price mPriceValue = new Price(0.0m);
        private DisplayArea mDisplayAreas = DisplayArea.None;
        private PriceType mPriceTypes = PriceType.None;
        private MarketHitCache mHit = null;

        //Constructors
        internal HitInfo()
        {
            mIsEmpty = true;
        }
        internal HitInfo(MarketHitCache hit, DisplayArea disparea, Price tickprice, PriceType prctyp)
        {
            mHit = hit;
            mIsEmpty = false;
            mDisplayAreas = disparea;
            mPriceValue = tickprice;
            mPriceTypes = prctyp;
        }
        /// <summary>
        /// Leaves the hit cache null, so Market returns null, while Price stays zero and no price
        /// types are set.
        /// </summary>
        internal HitInfo(DisplayArea disparea)
        {
            mIsEmpty = false;
            mDisplayAreas = disparea;
        }

        //Internal Properties
        internal MarketHitCache MarketHit
        {
            get { return mHit; }
        }

        //Public Properties
        public bool IsEmpty { get { return mIsEmpty; } }

        //Info
        public DALLEDEX.APIPlus.Market Market { get { return mHit != null ? mHit.Market : null; } }
        public Price Price { get { return mPriceValue; } }

        //Locations
        public DisplayArea DisplayAreas { get { return mDisplayAreas; } } //All display areas that were hit
        /// <summary>
        /// Each flag test masks one bit. For example, DisplayAreas of PriceScale|DepthDisplay makes
        /// both InPriceScale and InDepthDisplay true.
        /// </summary>
        public bool InPriceScale { get { return (mDisplayAreas & DisplayArea.PriceScale) != 0; } }
        public bool InDepthDisplay { get { return (mDisplayAreas & DisplayArea.DepthDisplay) != 0; } }

        //Header display area flags
        public bool InMarketHeader { get { return (mDisplayAreas & DisplayArea.MarketHeader) != 0; } }              //Market name/caption
        public bool InHighPriceHeader { get { return (mDisplayAreas & DisplayArea.HighPriceHeader) != 0; } }       //Daily high
        public bool InLowPriceHeader { get { return (mDisplayAreas & DisplayArea.LowPriceHeader) != 0; } }          //Daily Low
        public bool InMarketModeHeader { get { return (mDisplayAreas & DisplayArea.MarketModeHeader) != 0; } }      //Market mode
        public bool InNetChangeHeader { get { return (mDisplayAreas & DisplayArea.NetChangeHeader) != 0; } }        //Total net change in price (+/-)
        public bool InTTVHeader { get { return (mDisplayAreas & DisplayArea.TTVHeader) != 0; } }                    //Total Traded Volume display

        //Prices
        public PriceType Prices { get { return mPriceTypes; } } //All price types that were hit
        /// <summary>
        /// Price type tests work like the area tests; a hit carrying both the Bid and Trade bits
        /// reports true for both.
        /// </summary>
        public bool IsBidPrice { get { return (mPriceTypes & PriceType.Bid) != 0; } }
        public bool IsOfferPRice { get { return (mPriceTypes & PriceType.Offer) != 0; } }
        public bool IsTradePrice { get { return (mPriceTypes & PriceType.Trade) != 0; } }
        public bool IsSettlementPrice { get { return (mPriceTypes & PriceType.Settlement) != 0; } }

        //Debugging
        public override string ToString()
        {
            // Falls back to <None> when no market is held, so empty hits and area-only hits can
            // still be printed.
            string str = string.Format("Hit: Market={0}, TickPrice={1}, DisplatAreas={2}, PriceTypes={3}",
                Market != null ? Market.Display.Description(true) : "<None>", mPriceValue, mDisplayAreas, mPriceTypes);
            return str;
        }
    }
}
