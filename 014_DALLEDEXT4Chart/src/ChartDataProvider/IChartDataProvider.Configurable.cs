using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.ChartDataProvider
{
    /// <summary>An abstraction layer over all classes that implement <see cref="DALLEDEX.T4Chart.DataProvider.IDataProvider"/></summary>
    public interface IChartDataProvider : IConfigurable
    {
        /// <summary>
        /// The fields the provider supplies.
        /// </summary>
        DataProvider.DataDefinition DataDefinition { get; }

        /// <summary>Description of the provider, just a convenience for UI.</summary>
        string Description { get; }
    }
}
