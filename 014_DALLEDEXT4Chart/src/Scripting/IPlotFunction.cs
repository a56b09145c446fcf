/*
 * Plot function exposing its plot configuration and an array of value references.
 */
namespace DALLEDEX.T4Chart.Scripting
{
    using DALLEDEX.T4Chart.Studies;
    using DALLEDEX.T4Chart.DataProvider;

    interface IPlotFunction
    {
        PlotConfig PlotConfig { get; }
        ValueRef[] ValRefs { get; }
    }
}
