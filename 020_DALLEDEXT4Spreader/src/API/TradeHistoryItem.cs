/*
 * Records one trade on a market: its trade date, time, price, volume, historic flag and TTV, and
 * optionally the per-leg price quotes that imply it. Only Volume and TTV can change after
 * construction. Equality compares the time to the tick, the price, the historic flag and the
 * market ID, and ignores volume, TTV, trade date and leg quotes.
 */
#region Using
using System;
using System.Collections.Generic;

using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.Quoting;
#endregion
namespace DALLEDEX.T4Spreader.API
{
    public class TradeHistoryItem : IEquatable<TradeHistoryItem>
    {
        private Market mMarket;
        private DateTime mTradeDate;
        private DateTime mTime;
        private Price mPrice;
        private int mVolume;
        private bool mHistoric;
        private int mTTV;
        #region Implied Trades
        private List<PriceQuote> mLegPriceQuotes;        
        #endregion

        /// <summary>
        /// This constructor leaves mLegPriceQuotes null, so LegPriceQuotes returns null for trades
        /// built without leg quotes.
        /// </summary>
        public TradeHistoryItem(Market market, DateTime tradedate, DateTime time, Price price, int volume, bool historic, int ttv)
        {
            mMarket = market;
            mTradeDate = tradedate;
            mTime = time;
            mPrice = price;
            mVolume = volume;
            mHistoric = historic;
            mTTV = ttv;
        }

        public TradeHistoryItem(Market market, DateTime tradedate, DateTime time, Price price, int volume, bool historic, int ttv, List<PriceQuote> pLegPriceQuotes)
        {
            mMarket = market;
            mTradeDate = tradedate;
            mTime = time;
            mPrice = price;
            mVolume = volume;
            mHistoric = historic;
            mTTV = ttv;
            // The list is kept by reference, so later changes the caller makes to it show through
            // LegPriceQuotes.
            mLegPriceQuotes = pLegPriceQuotes;
        }

        public Market Market
        {
            get { return mMarket; }
        }
        public Price Price
        {
            get { return mPrice; }
        }

        public DateTime TradeDate
        {
            get { return mTradeDate; }
        }
        public DateTime Time
        {
            get { return mTime; }
        }
        public int Volume
        {
            get { return mVolume; }
            set { mVolume = value; }
        }

        public int TTV
        {
            get { return mTTV; }
            set { mTTV = value; }
        }

        public List<PriceQuote> LegPriceQuotes
        {
            get { return mLegPriceQuotes; }
        }

        public bool Historic
        {
            get { return mHistoric; }
        }
        public override string ToString()
        {
            // Prints the market description, the time to the millisecond, then volume@price, for
            // example "5@" followed by the price text.
            return string.Format("{0} {1:MM/dd/yyyy HH:mm:ss.fff} {2}@{3}", mMarket.Display.Description(true), mTime, mVolume, mPrice);
        }
        #region IEquatable<TradeHistoryItem> Members

        public override bool Equals(object poObj)
        {
            if (poObj == null) return false;
            TradeHistoryItem poToCompareItem = poObj as TradeHistoryItem;
            // The cast to object makes the null test a plain reference check.
            if ((object)poToCompareItem == null) 
                return false;
            return Equals(poToCompareItem);
        }
        public bool Equals(TradeHistoryItem poToCompareItem)
        {
            if (poToCompareItem == null) return false;
            else
            {
                // The checks run as nested conditions, and each must pass before the next is
                // tried. Two trades in the same tick at the same price, with the same historic
                // flag and market ID, are equal even when their volumes differ.
                if (Time.Ticks == poToCompareItem.Time.Ticks)
                {
                    if (this.Price.Equals(poToCompareItem.Price))
                    {
                        if (Historic == poToCompareItem.Historic)
                        {
                            if (Market.MarketID == poToCompareItem.Market.MarketID)
                            {
                                return true;
                            }
                        }
                    }
                }
            }
            return false;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        #endregion
    }
}
