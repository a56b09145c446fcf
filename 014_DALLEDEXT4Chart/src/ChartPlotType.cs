/*
 * Plot styles a series can use. None means settings only with no plot, which is distinct from
 * UnDefined.
 */
namespace DALLEDEX.T4Chart
{
    enum ChartPlotType
    {
        UnDefined,
        None,       //No plot - just settings
        Area,
        Band,
        Histogram,
        Line,
        Ribbon,
        Step,
        Point,
        Wavecrest,
        Candlestick,
        OHLC,
        HLC,
        LimitLine,
        RangeMarkers
    }
}
