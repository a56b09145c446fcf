/*
 * Immutable event data for one fill: its order and exchange trade ids, its time, the fill's price
 * and volume beside the order's own price and volume, the side, and a rollover flag.
 */
using System;

namespace DALLEDEX.T4Chart.Orders
{
    public class OrderFillEventArgs : EventArgs
    {
        public readonly string OrderID;
        public readonly string ExchangeTradeID;
        public readonly DateTime Time;
        /// <summary>
        /// Fill uses this as its chart value and FillVolume as its volume; the order fields travel
        /// alongside.
        /// </summary>
        public readonly double FillTickPrice;
        public readonly int FillVolume;
        public readonly double OrderTickPrice;
        public readonly int OrderVolume;
        public readonly BuySell Side;
        public readonly bool IsRollover;

        public OrderFillEventArgs(string orderid, string exchTradeID, DateTime time,
            double fillprice, int fillvolume,
            double ordprice, int ordvolume,
            BuySell side, bool rollover) : base()
        {
            OrderID = orderid;
            ExchangeTradeID = exchTradeID;
            Time = time;
            FillTickPrice = fillprice;
            FillVolume = fillvolume;
            OrderTickPrice = ordprice;
            OrderVolume = ordvolume;
            Side = side;
            IsRollover = rollover;
        }
    }
}
