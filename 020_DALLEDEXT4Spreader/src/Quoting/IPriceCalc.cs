using System;
namespace DALLEDEX.T4Spreader.Quoting
{
    /// <summary>
    /// Implementations of this interface generate or compute the
    /// implied spread bid and ask prices
    /// </summary>
    public interface IPriceCalc
    {
        /// <summary>
        /// Returns the Algebraic Expression of a Spread Quote Price.
        /// </summary>
        string AlgebraicExpression { get; }

        /// <summary>
        /// Returns the Implied Spread Price usign the specified Bid/Offer side together the array of PriceQuote per Leg.
        /// </summary>
        /// <param name="side">Spread side to be applied to price expression</param>
        /// <param name="quotes">Array of PriceQuote per leg</param>
        /// <param name="ProcessPricingEvents">Specifies whether pricing events should be prioritized. There are cases not to anymore refer to the PendingStrategyUpdateEvent.
            /// Since no modification in the StrategyModel nor holding ../StrategyXMLModel is done. Various Hosting uses the ComputeImpliedPrice, with exception of at the moment SCM. 
            /// SCM does not need bother about PricingEventPrioritization.
        /// </param>
        /// <returns>Returns the spread price</returns>
        Price? ComputeImpliedPrice(BuySell side, PriceQuote[] quotes, bool ProcessPricingEvents = true);
    }

}
