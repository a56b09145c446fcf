namespace DALLEDEX.T4Chart.ChartData
{
    /// <summary>
    /// A data point that holds a single value.
    /// </summary>
    internal interface IDataPointValue : IDataPoint
    {
        double Value { get; }
    }
}
