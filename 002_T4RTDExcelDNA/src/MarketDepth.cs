/*
 * Wraps a single depth message for one market and exposes its time, mode, flags, bid and offer
 * lists, and best prices. An instance is either empty, built around a new message carrying only
 * the market ID, or built around a received message. Market replaces the whole object on each
 * depth message instead of changing it. Lists and best prices are built on first access and
 * cached, which holds because the wrapped message field is readonly.
 */
using System;
using DALLEDEX;
using DALLEDEX.Messages;

namespace T4RTDExcelDNA
{
    internal class MarketDepth
    {
        private readonly RtdServer moRTDServer;
        private readonly Market moMarket;
        private MarketDepthList moBids;
        private MarketDepthList moOffers;
        private readonly MsgRTDMarketDepth moDepth;
        /// <summary>
        /// True only for the empty constructor, where Age reports zero instead of the message's tag
        /// age.
        /// </summary>
        private readonly bool mbEmptyDepth;
        private PriceVolume moBestBid;
        private PriceVolume moBestOffer;

        internal MarketDepth(RtdServer poRTDServer, Market poMarket)
        {
            moRTDServer = poRTDServer;
            moMarket = poMarket;
            moDepth = new MsgRTDMarketDepth();
            moDepth.MarketID = poMarket.MarketID;
            mbEmptyDepth = true;
        }

        internal MarketDepth(RtdServer poRTDServer, Market poMarket, MsgRTDMarketDepth poMessage)
        {
            moRTDServer = poRTDServer;
            moMarket = poMarket;
            moDepth = poMessage;
            mbEmptyDepth = false;
        }

        public RtdServer RTDServer
        {
            get { return moRTDServer; }
        }

        public decimal Age
        {
            get { return (mbEmptyDepth == true) ? Decimal.Zero : ((Message)moDepth).TagAge; }
        }

        public Market Market
        {
            get { return moMarket; }
        }

        public DateTime Time
        {
            get { return moDepth.Time; }
        }

        public MarketMode Mode
        {
            get { return moDepth.GetMode().Mode; }
        }

        public MarketFlags2 Flags
        {
            get { return (MarketFlags2)moDepth.GetMode().Flags; }
        }

        /// <summary>
        /// Built on first read from the message's bid lines and kept for later reads.
        /// </summary>
        public MarketDepthList Bids
        {
            get
            {
                if (moBids == null)
                {
                    moBids = new MarketDepthList(Market, moDepth.GetDepth().Bids);
                }
                return moBids;
            }
        }

        public MarketDepthList Offers
        {
            get
            {
                if (moOffers == null)
                {
                    moOffers = new MarketDepthList(Market, moDepth.GetDepth().Offers);
                }
                return moOffers;
            }
        }

        /// <summary>
        /// The first bid line, or an empty PriceVolume when there are no bids; cached like the
        /// lists.
        /// </summary>
        public PriceVolume BestBid
        {
            get
            {
                if (moBestBid == null)
                {
                    moBestBid = (Bids.Count > 0) ? Bids.GetByIndex(0) : new PriceVolume();
                }
                return moBestBid;
            }
        }

        public PriceVolume BestOffer
        {
            get
            {
                if (moBestOffer == null)
                {
                    moBestOffer = (Offers.Count > 0) ? Offers.GetByIndex(0) : new PriceVolume();
                }
                return moBestOffer;
            }
        }

        public DepthBuffer ChangeBuffer
        {
            get { return moDepth.ChangeBuffer; }
        }

        public DepthLevels ChangeLevel
        {
            get { return moDepth.ChangeLevel; }
        }

        /// <summary>
        /// Formats the best bid's price with the market's display settings. An empty best bid
        /// passes a null price.
        /// </summary>
        public string DisplayBestBidString
        {
            get { return Price.ToDisplay(Market, DisplayBestBid.Price); }
        }

        public PriceVolume DisplayBestBid
        {
            get { return BestBid; }
        }

        public string DisplayBestOfferString
        {
            get { return Price.ToDisplay(Market, DisplayBestOffer.Price); }
        }

        public PriceVolume DisplayBestOffer
        {
            get { return BestOffer; }
        }
    }
}
