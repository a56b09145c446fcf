using System;
using System.Collections.Generic;

namespace DALLEDEX.T4Controls
{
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
