using System;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Spreader
{
    /// <summary>
    /// Reports a pricing event of a strategy market: a trigger price reached, or a strategy price
    /// that could not be computed (over/under limit, overflow, divide by zero).
    /// </summary>
    public class PricingEventArgs : EventArgs
    {
        public enum EventType
        {
            None,
            Trigger,
            OverLimit,
            UnderLimit,
            OverFlow,
            UnderFlow,
            PriceOverflow,
            PriceUnderflow,
            DivideByZero
        }

        public readonly EventType _Type;
        public readonly string _SyntheticID;
        public readonly string _MarketID;
        public readonly Order _StrategyOrder;
        public readonly long _Tag;
        public readonly string _Description;

        public PricingEventArgs(EventType peType, string psSyntheticID, string psMarketID, Order poStrategyOrder, long plTag = 0, string psDescription = "")
        {
            _Type = peType;
            _SyntheticID = psSyntheticID;
            _MarketID = psMarketID;
            _StrategyOrder = poStrategyOrder;
            _Tag = plTag;
            _Description = psDescription;
        }
    }
}
