/*
 * Declares the contract an aggregator implements to take in market events one at a time: trades,
 * pre-built bars, settlements and market mode changes.
 */
namespace DALLEDEX.T4Chart.ChartData.Aggregators {
    using System;

    /// <summary>
    /// Two-state flag. Every Add method below takes it as its last argument, so each event can be
    /// marked as queued or not.
    /// </summary>
    enum Queueing { None, Queued }

    /// <summary>
    /// Defines methods used by <see cref="IntervalMap"/> to aggregate data
    /// </summary>
    interface IAggregator {
        /// <summary>
        /// A single trade: its time, price, volume, side, trade date, an arbitrary tag, and whether
        /// it arrived live.
        /// </summary>
        void AddTrade(DateTime time, Price tradePrice, int volume, BidOffer side, DateTime tradedate, object tag, bool islive, Queueing queueing);
        /// <summary>
        /// A complete bar with open/high/low/close plus volume and trade counts split by bid and
        /// offer side, carrying the same tag, live and queueing arguments as AddTrade.
        /// </summary>
        void AddBar(DateTime time, DateTime closetime, double open, double high, double low, double close, int volume, int volumeatbid, int volumeatoffer, int tradecount, int tradesatbid, int tradesatoffer, DateTime tradedate, object tag, bool islive, Queueing queueing);
        void AddSettlement(Settlement settl, Queueing queueing);
        void AddModeChange(MarketModeChange mode, Queueing queueing);
    }
}
