/*
 * The four price fields of a bar: open, high, low and close.
 */
namespace DALLEDEX.T4Chart
{
    enum PriceType
    {
        Open,
        High,
        Low,
        Close
    }
}
