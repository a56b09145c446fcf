/*
 * Records, for one market column, the screen rectangles where each part of that market was laid
 * out, plus its price scale and caption, so that a point can be tested against them. Single areas
 * are assigned through the setters. Bid, offer and trade areas are lists that callers fill
 * directly, since each can cover several rectangles. Each point test checks one stored area; an
 * area that was never set stays Rectangle.Empty, which contains no point, so it reports no hit.
 */
using System;
using System.Drawing;
using System.Collections;
using DALLEDEX.T4Controls.MiniMarket.Scale;

namespace DALLEDEX.T4Controls.MiniMarket
{
    internal class MarketHitCache
    {
        //MEMBERS
        ColumnDef mColumn = null;
        private Rectangle mMarketRect = Rectangle.Empty;
        private Rectangle mHeaderRect = Rectangle.Empty;
        private Rectangle mHighPriceDisplayRect = Rectangle.Empty;
        private Rectangle mLowPriceDisplayRect = Rectangle.Empty;
        private Rectangle mMarketModeRect = Rectangle.Empty;
        private Rectangle mTTVRect = Rectangle.Empty;
        private Rectangle mNetChangeRect = Rectangle.Empty;
        private Rectangle mDepthRect = Rectangle.Empty;
        /// <summary>
        /// These lists hold boxed Rectangle values. The point tests cast each entry to Rectangle
        /// while iterating, so any other type added here throws during a test.
        /// </summary>
        private ArrayList mBidRects = new ArrayList();
        private ArrayList mOfferRects = new ArrayList();
        private ArrayList mTradeRects = new ArrayList();
        private Rectangle mSettlementPriceRect = Rectangle.Empty;
        private IPriceScale mPriceScale = null;
        private string mMarketCaption = string.Empty;

        //CONSTRUCTOR
        public MarketHitCache(ColumnDef col)
        {
            mColumn = col;
        }

        //PUBLIC PROPERTIES
        public ColumnDef Column { get { return mColumn; } }
        public Rectangle MarketRect { get { return mMarketRect; } set { mMarketRect = value; } }
        public Rectangle HeaderRect { get { return mHeaderRect; } set { mHeaderRect = value; } }
        public Rectangle HighPriceRect { get { return mHighPriceDisplayRect; } set { mHighPriceDisplayRect = value; } }
        public Rectangle LowPriceRect { get { return mLowPriceDisplayRect; } set { mLowPriceDisplayRect = value; } }
        public Rectangle MarketModeRect { get { return mMarketModeRect; } set { mMarketModeRect = value; } }
        public Rectangle TTVRect { get { return mTTVRect; } set { mTTVRect = value; } }
        public Rectangle NetChangeRect { get { return mNetChangeRect; } set { mNetChangeRect = value; } }
        public Rectangle DepthRect { get { return mDepthRect; } set { mDepthRect = value; } }
        public ArrayList BidRects { get { return mBidRects; } }
        public ArrayList OfferRects { get { return mOfferRects; } }
        public ArrayList TradeRects { get { return mTradeRects; } }
        public Rectangle SettlementRect { get { return mSettlementPriceRect; } set { mSettlementPriceRect = value; } }
        /// <summary>
        /// The price scale is only stored and handed back; no hit test here uses it.
        /// </summary>
        public IPriceScale Scale { get { return mPriceScale; } set { mPriceScale = value; } }
        public string MarketCaption { get { return mMarketCaption; } set { mMarketCaption = value; } }
        public DALLEDEX.APIPlus.Market Market { get { return mColumn.Market; } }
        public ColumnType ColumnType { get { return mColumn.ColumnType; } }

        //PUBLIC METHODS
        public bool ContainsPoint(Point pt) { return mMarketRect.Contains(pt); }
        public bool InHeader(Point pt) { return mHeaderRect.Contains(pt); }
        public bool InHighPriceHeader(Point pt) { return mHighPriceDisplayRect.Contains(pt); }
        public bool InLowPriceHeader(Point pt) { return mLowPriceDisplayRect.Contains(pt); }
        public bool InMarketModeHeader(Point pt) { return mMarketModeRect.Contains(pt); }
        public bool InTTVHeader(Point pt) { return mTTVRect.Contains(pt); }
        public bool InNetChangeHeader(Point pt) { return mNetChangeRect.Contains(pt); }
        public bool InDepthDisplay(Point pt) { return mDepthRect.Contains(pt); }
        /// <summary>
        /// Returns true at the first bid rectangle holding the point, and false when the list is
        /// empty; the offer and trade tests below work the same way.
        /// </summary>
        public bool InBidPrice(Point pt)
        {
            foreach (Rectangle rect in mBidRects)
            {
                if (rect.Contains(pt))
                    return true;
            }
            return false;
        }
        public bool InOfferPrice(Point pt)
        {
            foreach (Rectangle rect in mOfferRects)
            {
                if (rect.Contains(pt))
                    return true;
            }
            return false;
        }
        public bool InTradePrice(Point pt)
        {
            foreach (Rectangle rect in mTradeRects)
            {
                if (rect.Contains(pt))
                    return true;
            }
            return false;
        }
        public bool InSettlementPrice(Point pt) { return mSettlementPriceRect.Contains(pt); }
    }
}
