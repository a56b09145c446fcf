/*
 * Holds a price, volume and side quoted on a market, with an optional quote type and trade. A
 * shared Empty instance comes from the protected constructor, and IsEmpty is also true for any
 * quote that has no price. IncrementPrice and NewVolume return new quotes, while SetVolume,
 * SetPrice and ReverseSide change the instance in place, so every holder of a shared quote sees
 * those changes. Equality compares price, volume, side, type and trade reference, but not the
 * market.
 */
using System;
using System.Collections.Generic;

using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Spreader {
    public class PriceQuote {
        /// <summary>
        /// A shared empty sentinel; its readonly mIsEmpty flag keeps IsEmpty true even if a price
        /// is later set on it.
        /// </summary>
        public static readonly PriceQuote Empty;

        private readonly QuoteType mType = QuoteType.None;
        private Market mMarket;
        private Price? mPrice;
        private int mVolume;
        private BuySell mSide;
        private readonly bool mIsEmpty = false; 
        Trade mTrade = null;

        static PriceQuote() {
            Empty      = new PriceQuote();
        }

        /// <summary>
        /// Leaves the market, price and trade at their defaults and only flags the quote as empty.
        /// </summary>
        protected PriceQuote() {
            mIsEmpty = true;
        }
        public PriceQuote(Market market, Price? price, int volume, BuySell side, Trade poTrade, QuoteType type = QuoteType.None) {
            mMarket    = market;
            mPrice     = price;
            mVolume    = volume;
            mSide      = side;
            mType      = type;
            mTrade     = poTrade;
        }
        public PriceQuote(Market market, Price? price, int volume, BuySell side, QuoteType type = QuoteType.None) {
            mMarket    = market;
            mPrice     = price;
            mVolume    = volume;
            mSide      = side;
            mType      = type;
        }

        public bool               IsEmpty    { get { return mIsEmpty || mPrice == null; } }
        public Market             Market     { get { return mMarket; } }
        public Price?             Price      { get { return mPrice; } }
        public int                Volume     { get { return mVolume; } }
        public BuySell            Side       { get { return mSide; } }
        public QuoteType          Type       { get { return mType; } }
        public Trade              Trade      { get { return mTrade; } }

        public PriceQuote IncrementPrice(int increments) {
            // A missing price is taken as the default Price before the increments are added, and
            // the new quote carries no Trade reference.
            return new PriceQuote(mMarket, mPrice.GetValueOrDefault().AddIncrements((Price.IMarketConversion) mMarket, (decimal) increments), mVolume, mSide, mType);
        }
        public PriceQuote NewVolume(int volume) {
            // Unlike IncrementPrice, this copy keeps the trade reference.
            return new PriceQuote(mMarket, mPrice, volume, mSide,mTrade, mType);
        }
        public void SetVolume(int piVolume){
            // A negative volume is ignored and leaves the old value, while zero is accepted.
            mVolume = piVolume > -1 ? piVolume : mVolume;
        }
        public void SetPrice(Price poPrice) {
            mPrice    = poPrice;
        }
        public void ReverseSide() {
            mSide = mSide == BuySell.Buy ? BuySell.Sell : BuySell.Buy;
        }
        public override bool Equals(object obj) {
            PriceQuote pq = obj as PriceQuote;
            if (pq != null) {
                // A quote without a price equals no quote with one; the market
                // itself is not compared.
                return mPrice == pq.mPrice && mVolume == pq.mVolume && mSide == pq.mSide && mType == pq.mType && (object) mTrade == (object) pq.mTrade;
            }
            return false;
        }
        public override int GetHashCode() {
            int hash = 17;
            // Trade and market are left out of the hash; since they are a subset of what Equals
            // compares, equal quotes still hash alike.
            hash = hash * 23 + mPrice.GetHashCode();
            hash = hash * 23 + mVolume.GetHashCode();
            hash = hash * 23 + mSide.GetHashCode();
            hash = hash * 23 + mType.GetHashCode();
            return hash;
        }
        public override string ToString() {
            if (IsEmpty) {
                return "<empty>";
            } else {
                // IsEmpty being false guarantees mPrice has a value here.
                return string.Format("{0} {1}@{2}", Side, Volume, Price.Value);
            }
        }
    }
}
