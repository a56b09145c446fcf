/*
 * Bundles the sources for one ladder refresh, which DepthSnapshot reads in its constructor: the
 * market's depth, order book, trade, settlement, high and low, trade history and trade volume,
 * plus ladder options and position data. Trade, settlement and high/low are fetched from the
 * depth's Market when the args are built. The first constructor also takes a Position. The second
 * leaves position data empty and turns off average open price and trade history.
 */
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.MarketLadder
{
    public class DepthUpdateArgs
    {
        public DepthUpdateArgs(
            MarketDepth depth, 
            MarketByOrder mbo,
            Position position, 
            MarketTradeHistory hist, 
            MarketTradeVolume vol, 
            bool lasttradespd, 
            bool avgopenprc, 
            int maxtradehist)
        {
            // If the constructor fails part-way, the error is only traced. Properties not yet set
            // stay null, except PositionExchangeOrderIDs, which falls back to an empty list because
            // DepthSnapshot reads it through Count.
            try
            {
                Market = depth.Market;
                MBO = mbo;
                MarketDepth = depth;

                MarketTrade = depth.Market.GetTrade();
                MarketSettlement = depth.Market.GetSettlement();
                MarketHighLow = depth.Market.GetHighLow();

                MarketTradeHistory = hist;
                MarketTradeVolume = vol;

                LastTradeSpread = lasttradespd;
                AverageOpenPrice = avgopenprc;
                MaxTradeHistory = maxtradehist;

                // Position
                PositionNet = position.Display.AverageNet;
                PositionAverageFillPrice = position.Display.AveragePrice;
                // Each exchange order ID is cut at the first underscore and the leading part is
                // parsed as a ulong; IDs that are empty or don't parse are dropped. For example,
                // "987654_3" gives 987654, while "X12_3" is dropped. DepthSnapshot matches these
                // numbers against the order book's keys.
                PositionExchangeOrderIDs = position.Orders.Select(
                    order =>
                    {
                        if (string.IsNullOrEmpty(order.ExchangeOrderID))
                            return default(ulong?);
                        string[] splitted = order.ExchangeOrderID.Split('_');
                        if (splitted.Length > 0)
                        {
                            ulong id;
                            return ulong.TryParse(splitted[0], out id) ? id : default(ulong?);
                        }
                        else
                        {
                            ulong id;
                            return ulong.TryParse(order.ExchangeOrderID, out id) ? id : default(ulong?);
                        }
                    }).Where(id => id.HasValue).Select(id => id.Value).ToList();
            }
            catch (System.Exception ex)
            {
                Tracing.ErrorTrace("DepthUpdateArgs(), Error: {0}", ex);
                if (PositionExchangeOrderIDs == null)
                    PositionExchangeOrderIDs = new List<ulong>();
            }
        }

        /// <summary>
        /// Variant without a position. MaxTradeHistory 0 makes DepthSnapshot copy no trade history,
        /// AverageOpenPrice false adds no average-price flag, and the empty ID list attaches no
        /// order positions.
        /// </summary>
        public DepthUpdateArgs(
            MarketDepth depth,
            MarketByOrder mbo,
            MarketTradeHistory hist,
            MarketTradeVolume vol,
            bool lasttradespd)
        {
            Market = depth.Market;
            MBO = mbo;
            MarketDepth = depth;

            MarketTrade = depth.Market.GetTrade();
            MarketSettlement = depth.Market.GetSettlement();
            MarketHighLow = depth.Market.GetHighLow();

            MarketTradeHistory = hist;
            MarketTradeVolume = vol;

            LastTradeSpread = lasttradespd;
            AverageOpenPrice = false;
            MaxTradeHistory = 0;

            PositionNet = 0;
            PositionAverageFillPrice = null;
            PositionExchangeOrderIDs = new List<ulong>();
        }

        public Market Market { get; private set; }
        public MarketByOrder MBO { get; private set; }
        public MarketDepth MarketDepth { get; private set; }
        public MarketTrade MarketTrade { get; private set; }
        public MarketSettlement MarketSettlement { get; private set; }
        public MarketHighLow MarketHighLow { get; private set; }
        public MarketTradeHistory MarketTradeHistory { get; private set; }
        public MarketTradeVolume MarketTradeVolume { get; private set; }

        public bool LastTradeSpread { get; private set; }
        public bool AverageOpenPrice { get; private set; }
        public int MaxTradeHistory { get; private set; }

        public int PositionNet { get; private set; }
        public Price? PositionAverageFillPrice { get; private set; }
        public List<ulong> PositionExchangeOrderIDs { get; private set; }
    }
}
