using System;
using System.Linq;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Spreader.Position
{
    /// <summary>
    /// Represents a trade in the Spread Quote Market, synthesized from fills in the legs.
    /// </summary>
    public class SpreadTrade : Trade
    {
        private string mTradeID;
        private DateTime mTime;
        private DateTime mTradeDate;
        private DateTime mExchangeTime;
        private Price mPrice;
        private int mVolume;
        /// <summary>
        /// Unfilled portion left over when leg fills were combined into this spread trade; set once
        /// and never recomputed.
        /// </summary>
        private int mResidualVolume;

        /// <summary>
        /// Creates instance.
        /// </summary>
        public SpreadTrade(Host host, Order order, DateTime time, DateTime exchangeTime, DateTime tradeDate, Price price, int volume, int residualVolume)
             : base(host, order)
        {            
            // The generated ID is returned by TradeID below, so callers can use it to match this trade.
            mTradeID = Guid.NewGuid().ToString();
            mTime = time;
            mTradeDate = tradeDate;
            mExchangeTime = exchangeTime;
            mPrice = price;                        
            mVolume = volume;
            mResidualVolume = residualVolume;
        }

        /// <summary>
        /// Gets an empty string.  No contra broker.
        /// </summary>
        public override string ContraBroker
        {
            // Synthesized from leg fills, so there is no counterparty; callers get an empty string
            // rather than null.
            get { return ""; }
        }

        /// <summary>
         /// Gets an empty string.  No contra trader.
        /// </summary>
        public override string ContraTrader
        {
            get { return ""; }
        }
        
        /// <summary>
        /// Gets the trade time from the exchange
        /// </summary>
        public override DateTime ExchangeTime
        {
            get { return mExchangeTime; }
        }
                
        /// <summary>
        /// Gets empty string - no trade ID
        /// </summary>
        public override string ExchangeTradeID
        {
            // No exchange ever issued this trade, so there is no exchange trade ID to report.
            get { return ""; }
        }

        /// <summary>
        /// Gets the generated unique trade ID
        /// </summary>
        public override string TradeID
        {
            get { return mTradeID; }
        }

        /// <summary>
        /// Gets the residual volume that wasn't filled
        /// </summary>
        public override int ResidualVolume
        {
            get { return mResidualVolume; }
        }

        /// <summary>
        /// Gets the trade price
        /// </summary>
        public override Price Price
        {
            get { return mPrice; }
        }

        /// <summary>
        /// Gets the time this trade was created
        /// </summary>
        public override DateTime Time
        {
            get { return mTime; }
        }

        /// <summary>
        /// Gets the trade date
        /// </summary>
        public override DateTime TradeDate
        {
            get { return mTradeDate; }
        }

        /// <summary>
        /// Gets the trade volume
        /// </summary>
        public override int Volume
        {
            get { return mVolume; }
        }
    }
}
