/*
 * Count plus indexed access to IDataPointValue items.
 */
namespace DALLEDEX.T4Chart.Studies.Computations.Sources
{
    using DALLEDEX.T4Chart.ChartData;

    interface IValueSource
    {
        int Count { get; }
        IDataPointValue this[int index] { get; }
    }
}
