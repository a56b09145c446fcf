/*
 * Ways a candlestick can be drawn, including Line and None.
 */
namespace DALLEDEX.T4Chart
{
    public enum CandlestickType
    {
        Solid,
        Hollow,
        Rising,
        Falling,
        Line,
        None
}
}
