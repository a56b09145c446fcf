namespace DALLEDEX.T4Controls
{
    /// <summary>
    /// Price.IsValid(market), which the depth snapshot calls and 008's Price does not (yet) have:
    /// a price is valid when it lies on one of the market's ticks.
    /// </summary>
    internal static class PriceExtensions
    {
        public static bool IsValid(this Price price, Price.IMarketConversion market)
        {
            return price.RoundDown(market) == price;
        }
    }
}
