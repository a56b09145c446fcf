/*
 * Exposes a read-only integer AccIndex for types that carry one.
 */
namespace DALLEDEX.T4Chart.ChartData
{
    internal interface IAccumable
    {
        int AccIndex { get; }
    }
}
