/*
 * Order and position feed for one market, with events for working-order changes, fills, position
 * updates and initialization, plus market depth and UPL.
 */
namespace DALLEDEX.T4Chart.Orders
{
    using System;
    using DALLEDEX.T4Chart.MarketData;

    public interface IOrderInterface : IDisposable
    {
        event EventHandler<OrderEventArgs> WorkingOrdersUpdated;
        event EventHandler<OrderFillEventArgs> OrderFilled;
        event EventHandler<PositionUpdateEventArgs> PositionUpdate;
        event EventHandler Initialized;

        /// <summary>
        /// Initialize, IsInitialized and the Initialized event describe the startup sequence.
        /// </summary>
        void Initialize();
        bool IsInitialized { get; }
        string MarketId { get; }
        string MarketDescription { get; }
        IMarket Market { get; }

        MarketDepthData MarketDepth { get; }

        double UPL { get; }
    }

    /// <summary>
    /// Two UPL calculation bases: best bid/offer or last trade.
    /// </summary>
    public enum UPLCalcType {BestBidOffer, LastTrade};
}
