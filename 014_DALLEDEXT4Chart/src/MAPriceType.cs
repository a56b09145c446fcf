/*
 * Which bar price feeds a moving average, from Opening to Weighted.
 */
namespace DALLEDEX.T4Chart
{
    public enum MAPriceType
    {
        Opening,
        High,
        Low,
        Closing,
        Average,
        Typical,
        Weighted
    }
}
