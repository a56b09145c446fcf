/*
 * Declares an internal class that holds only an empty constructor.
 */
namespace DALLEDEX.T4Spreader
{
    internal class MarketDetails
    {
        public MarketDetails()
        {
        }
    }
}
