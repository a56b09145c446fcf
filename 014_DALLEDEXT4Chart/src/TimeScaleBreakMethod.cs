/*
 * How the time scale treats gaps: OpenMarket, ContinuousScale or BreakAllGaps.
 */
namespace DALLEDEX.T4Chart
{
    enum TimeScaleBreakMethod
    {
        OpenMarket,
        ContinuousScale,
        BreakAllGaps
    }
}
