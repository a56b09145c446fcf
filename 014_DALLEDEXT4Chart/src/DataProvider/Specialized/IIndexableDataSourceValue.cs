/*
 * A data source value whose fields can also be read by position or by name.
 */
namespace DALLEDEX.T4Chart.DataProvider.Specialized
{
    using DALLEDEX.T4Chart.ChartData;

    interface IIndexableDataSourceValue : IDataSourceValue {
        
        object this[int index] { get; }
        object this[string name] { get; }
    }
}
