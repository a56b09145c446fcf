/*
 * Three market trend states: Uptrending, Downtrending and Trading.
 */
namespace DALLEDEX.T4Chart
{
    enum MarketDirection
    {
        Uptrending,
        Downtrending,
        Trading
    }
}
