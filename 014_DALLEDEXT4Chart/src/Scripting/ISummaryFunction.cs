/*
 * Summary function exposing its SummaryConfig.
 */
namespace DALLEDEX.T4Chart.Scripting
{
    interface ISummaryFunction
    {
        SummaryConfig SummaryConfig { get; }
    }
}
