/*
 * Contract for an item the chart can list as a data source: description, default alias and data
 * definition.
 */
namespace DALLEDEX.T4Chart.ChartDataProvider
{
    using System.ComponentModel.Composition;
    using DALLEDEX.T4Chart.DataProvider;
    using DALLEDEX.T4Chart.MarketData;

    public interface IChartDataProvider
    {
        string Description { get; }
        string DefaultAlias { get; }
        DataDefinition DataDefinition { get; }
    }
}
