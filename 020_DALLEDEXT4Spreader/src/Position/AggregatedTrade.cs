using System;
using System.Collections.Generic;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Spreader
{
    /// <summary>A strategy trade with the session it comes from, for the average open price.</summary>
    internal class AggregatedTrade
    {
        public AggregatedTrade(Trade poTrade, TradeType penTradeType)
        {
            Trade = poTrade;
            TradeType = penTradeType;
        }

        public Trade Trade { get; private set; }
        public TradeType TradeType { get; private set; }
    }

    /// <summary>Orders trades by time, then by exchange time.</summary>
    internal class TradeComparer : IComparer<Trade>
    {
        public int Compare(Trade x, Trade y)
        {
            if (ReferenceEquals(x, y)) return 0;
            if (x == null) return -1;
            if (y == null) return 1;
            int c = x.Time.CompareTo(y.Time);
            return c != 0 ? c : x.ExchangeTime.CompareTo(y.ExchangeTime);
        }
    }

    /// <summary>Orders aggregated trades as their trades.</summary>
    internal class AggregatedTradeComparer : IComparer<AggregatedTrade>
    {
        private readonly TradeComparer mTradeComparer = new TradeComparer();

        public int Compare(AggregatedTrade x, AggregatedTrade y)
        {
            if (ReferenceEquals(x, y)) return 0;
            if (x == null) return -1;
            if (y == null) return 1;
            return mTradeComparer.Compare(x.Trade, y.Trade);
        }
    }
}
