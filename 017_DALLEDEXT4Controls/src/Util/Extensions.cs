using System;
using System.Collections.Generic;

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

    /// <summary>
    /// ForEach over any sequence, as the depth snapshot uses it on the market-by-order books.
    /// </summary>
    internal static class EnumerableExtensions
    {
        public static void ForEach<T>(this IEnumerable<T> items, Action<T> action)
        {
            foreach (var item in items)
            {
                action(item);
            }
        }
    }
}
