/*
 * Takes a one-time snapshot of a market's trade, depth, high/low and settlement figures and
 * exposes them as read-only values. The two public constructors read the same trade, depth and
 * high/low data. The first builds the Settlement from the market's own settlement data; the second
 * takes a Settlement from the caller. MarketState is always derived from MarketMode through
 * ConvertMarketModeToState. Price values are stored as Price and converted to double through
 * decimal only when read.
 */
using System;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Controls.Chart.Markets.Util
{
    public sealed class MarketDetails
    {
        /// <summary>
        /// Shared placeholder instance: mode Unmatched, state Undefined, no trade, high/low or net
        /// change values, zero volume and an empty Settlement.
        /// </summary>
        public static MarketDetails Empty = new MarketDetails();

        private readonly Price? mNetChangeTicks;
        private readonly Price? mLastTradePrice;
        private readonly Price? mHighPrice;
        private readonly Price? mLowPrice;
        private readonly Market mMarket;

        /// <summary>
        /// Called only by the Empty field.
        /// </summary>
        private MarketDetails()
        {
            MarketMode = MarketMode.Unmatched;
            MarketState = ConvertMarketModeToState(MarketMode);
            mLastTradePrice = null;
            mLastTradePrice = null;
            mHighPrice = null;
            mLowPrice = null;
            mNetChangeTicks = null;
            NetChangePercent = 0.0d;
            TotalTradedVolume = 0;
            Settlement = DALLEDEX.T4Chart.ChartData.Settlement.Empty;
        }

        /// <summary>
        /// Every value is read once, here, so the instance does not follow later changes in the
        /// market.
        /// </summary>
        public MarketDetails(Market market)
        {
            this.mMarket = market;

            var mktTrade = market.GetTrade();
            var mktDepth = market.GetDepth();
            var mktSettlement = market.GetSettlement();
            var mktHL = market.GetHighLow();

            this.MarketMode = mktDepth.Mode;
            this.MarketState = ConvertMarketModeToState(this.MarketMode);
            // Without a last trade, both the price and LastTradeVolume stay null.
            this.mLastTradePrice = mktTrade.LastTrade?.Price;
            this.mHighPrice = mktHL.HighPrice;
            this.mLowPrice = mktHL.LowPrice;
            this.LastTradeVolume = mktTrade.LastTrade?.Volume;
            this.mNetChangeTicks = mktTrade.NetChange;
            // NetChangePercent is null whenever NetChange is absent, so the two properties are
            // either both null or both set.
            this.NetChangePercent = this.mNetChangeTicks.HasValue ? (double)mktTrade.NetChangePercent : (double?)null;
            this.TotalTradedVolume = mktTrade.TotalTradedVolume;

            // The trade date is resolved from the settlement time through the contract's TradeDate
            // rules.
            var tradeDate = market.Contract.TradeDate.GetTradeDate(mktSettlement.Time);
            // A missing settlement price becomes the default Price through GetValueOrDefault
            // before it is converted to double.
            this.Settlement = new DALLEDEX.T4Chart.ChartData.Settlement(tradeDate, mktSettlement.Time, System.Convert.ToDouble((decimal)mktSettlement.Price.GetValueOrDefault()));
        }

        /// <summary>
        /// Same snapshot as the other constructor, except that the market's own settlement is not
        /// read and the supplied one is stored as given.
        /// </summary>
        public MarketDetails(Market market, Settlement settl)
        {
            this.mMarket = market;

            var mktTrade = market.GetTrade();
            var mktDepth = market.GetDepth();
            var mktHL = market.GetHighLow();

            this.MarketMode = mktDepth.Mode;
            this.MarketState = ConvertMarketModeToState(this.MarketMode);
            this.mLastTradePrice = mktTrade.LastTrade?.Price;
            this.mHighPrice = mktHL.HighPrice;
            this.mLowPrice = mktHL.LowPrice;
            this.LastTradeVolume = mktTrade.LastTrade?.Volume;
            this.mNetChangeTicks = mktTrade.NetChange;
            this.NetChangePercent = this.mNetChangeTicks.HasValue ? (double)mktTrade.NetChangePercent : (double?)null;
            this.TotalTradedVolume = mktTrade.TotalTradedVolume;
            this.Settlement = settl;
        }

        public override string ToString()
        {
            string last_trade_str = "n/a";
            if (mLastTradePrice.HasValue && mLastTradePrice.HasValue)
            {
                // Shows the raw price, then '@', then the market-formatted text from
                // Price.ToDisplay. The "n/a" text above is kept when there is no last trade.
                last_trade_str = string.Format("{0}@{1}", mLastTradePrice.Value, Price.ToDisplay(mMarket, mLastTradePrice.Value));
            }
            return string.Format(
                "Mode: {0}, LastTrade: {1},  NetChg: {2}, NetChg%: {3}, TTV: {4}",
                this.MarketState,
                last_trade_str,
                this.NetChange,
                this.NetChangePercent,
                this.TotalTradedVolume);
        }

        public MarketMode MarketMode
        {
            get;
        }

        public MarketState MarketState
        {
            get;
        }

        public double? NetChange
        {
            get
            {
                // Converts through decimal to double, and returns null when the snapshot had no
                // net change.
                if (mNetChangeTicks.HasValue)
                {
                    return System.Convert.ToDouble((decimal)mNetChangeTicks.GetValueOrDefault());
                }
                else
                {
                    return null;
                }
            }
        }
        public double? NetChangePercent
        {
            get;
        }

        public double? LastTradePrice => System.Convert.ToDouble((decimal)mLastTradePrice.GetValueOrDefault());

        /// <summary>
        /// A missing high or low price yields the converted default Price rather than null.
        /// </summary>
        public double HighPrice => System.Convert.ToDouble((decimal)mHighPrice.GetValueOrDefault());

        public double LowPrice => System.Convert.ToDouble((decimal)mLowPrice.GetValueOrDefault());

        public int? LastTradeVolume
        {
            get;
        }

        public int TotalTradedVolume
        {
            get;
        }

        public Settlement Settlement
        {
            get;
        }

        /// <summary>
        /// PreOpen counts as Open; any mode not listed maps to Closed.
        /// </summary>
        public static MarketState ConvertMarketModeToState(MarketMode mode)
        {
            // Unmatched is the only mode that maps to Undefined, and it is the mode the Empty
            // instance carries.
            switch (mode)
            {
                case MarketMode.NormalOpen:
                case MarketMode.PreOpen:
                    return MarketState.Open;
                case MarketMode.NormalClosed:
                case MarketMode.FinalSettlement:
                case MarketMode.Expired:
                    return MarketState.Closed;
                case MarketMode.Unmatched:
                    return MarketState.Undefined;
                default:
                    return MarketState.Closed;
            }
        }
    }
}
