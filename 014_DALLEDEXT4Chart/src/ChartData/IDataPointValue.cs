/*
 * A timed point carrying one double Value, also usable as a data source value.
 */
namespace DALLEDEX.T4Chart.ChartData
{
    internal interface IDataPointValue : IDataPoint, DataProvider.IDataSourceValue
    {
        double Value { get; }
    }
}
