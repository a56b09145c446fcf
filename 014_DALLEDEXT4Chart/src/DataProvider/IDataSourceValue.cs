/*
 * A data point that also carries one untyped Value.
 */
namespace DALLEDEX.T4Chart.DataProvider {
    using DALLEDEX.T4Chart.ChartData;

    public interface IDataSourceValue : IDataPoint {
        object Value { get; }
    }
}
