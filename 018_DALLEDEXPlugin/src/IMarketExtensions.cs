namespace DALLEDEX.Plugin
{
    /// <summary>
    /// Extension methods for PluginInterfaces.IMarket type
    /// </summary>
    /// <remarks>
    /// Add in seperate file because this is an implementation detail, not defining interface</remarks>
    public static class IMarketExtensions
    {
        /// <summary>
        /// Each of these overloads converts the double to decimal first. That cast throws
        /// OverflowException for NaN, infinity, or a magnitude beyond the decimal range.
        /// </summary>
        public static string FormatPriceToDisplay(this IMarket market, double price)
        {
            return market.FormatPriceToDisplay((decimal)price);
        }

        public static double ConvertPriceToCash(this IMarket market, double price)
        {
            // The decimal result is cast back to double, so precision beyond a double is lost.
            return (double)market.ConvertPriceToCash((decimal)price);
        }

        public static double ConvertCashToPrice(this IMarket market, double cash)
        {
            return (double)market.ConvertCashToPrice((decimal)cash);
        }

        public static decimal RoundPriceToWholeIncrement(this IMarket market, double price, Rounding rounding)
        {
            return market.RoundPriceToWholeIncrement((decimal)price, rounding);
        }
    }
}
