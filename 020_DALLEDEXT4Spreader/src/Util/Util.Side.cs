namespace DALLEDEX.T4Spreader
{
    static partial class Util
    {
        /// <summary>
        /// The side of a leg order for a strategy order: a buy of the strategy trades each leg on
        /// its defined side, a sell trades the opposite side. Given only the leg side, the
        /// opposite side.
        /// </summary>
        public static BuySell OpposingSide(BuySell legSide, BuySell orderSide = BuySell.Sell)
        {
            if (orderSide != BuySell.Sell)
                return legSide;
            if (legSide == BuySell.Buy)
                return BuySell.Sell;
            if (legSide == BuySell.Sell)
                return BuySell.Buy;
            return legSide;
        }
    }
}
