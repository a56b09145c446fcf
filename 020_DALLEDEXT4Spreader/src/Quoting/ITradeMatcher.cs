using System;
using System.Collections.Generic;

using DALLEDEX.T4Spreader.API;

namespace DALLEDEX.T4Spreader.Quoting
{
    /// <summary>
    /// Matches individual leg trades into spread trades and tracks traded volume by kind. Disposing
    /// it stops matching and unsubscribes its events.
    /// </summary>
    public interface ITradeMatcher : IDisposable
    {
        event EventHandler ChartDataComplete;
        /// <summary>
        /// Gets or sets the historic total total traded volume
        /// </summary>
        int HistoricTotalTradedVolume { get;set;}
        /// <summary>
        /// Gets or sets Theoretical total traded volume
        /// </summary>
        int TheoreticalTotalTradedVolume { get;set;}
        /// <summary>
        /// Gets or sets Actual total traded volume
        /// </summary>
        int ActualTotalTradedVolume { get;set;}
        /// <summary>
        /// Gets the total traded volume
        /// </summary>
        int TotalTradedVolume { get; }
        /// <summary>
        /// Gets or sets the trade matching interval
        /// </summary>
        int TradeMatchingInterval { get;set;}
        /// <summary>
        /// Gets or sets if this trade matcher can evoke implied trades
        /// </summary>
        /// <remarks>
        /// Used for soft delete. In case implied trades are no longer matched, but
        /// there are still actual trades outstanding
        /// </remarks>
        bool EnableDueToSpreadMatching { get;set;}
        /// <summary>
        /// Process leg trades
        /// </summary>
        /// <param name="trade"></param>
        void ProcessLegTrade(DALLEDEX.T4Spreader.API.TradeHistoryItem trade);

        /// <summary>
        /// Called to unsubscribe various events and stop matching
        /// </summary>
        void Dispose();

        /// <summary>
        /// Returns the spread trades matched from the leg trades processed so far.
        /// </summary>
        List<DALLEDEX.T4Spreader.API.TradeHistoryItem> MatchTrades();
        /// <summary>
        /// Matches implied trades from the per-leg collections. pbAdjustWithCurrentTTV defaults to
        /// false, so by default the current total traded volume is not applied.
        /// </summary>
        List<DALLEDEX.T4Spreader.API.TradeHistoryItem> MatchImpliedTrades(
            DALLEDEX.T4Spreader.API.SpreaderMarket poSpreaderMarket, 
            LegTradeCollection[] poTradesByLeg,
            bool pbAdjustWithCurrentTTV = false);
        
    }
}
