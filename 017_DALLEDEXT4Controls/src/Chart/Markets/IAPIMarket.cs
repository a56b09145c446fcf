using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.Chart.Markets
{
    /// <summary>
    /// Common interface for all markets. Allows collection of heterogenous markets
    /// </summary>
    public interface IAPIMarket
    {
        /// <summary>
        /// A reference to the APIPlus Market for the current MarketID in this box.
        /// </summary>
        DALLEDEX.APIPlus.Market ActiveMarket { get; }
    }
}
