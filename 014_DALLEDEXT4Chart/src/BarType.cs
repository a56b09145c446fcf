/*
 * The four basic bar styles, with the same names, order and descriptions as the first four
 * BarChartType members.
 */
using System.ComponentModel;

namespace DALLEDEX.T4Chart
{
    public enum BarType
    {
        #region Values

        [Description("Candlestick")] CandleStick,

        [Description("OHLC")] OHLCBar,

        [Description("Line")] Line,

        [Description("HLC")] HLCBar,
        #endregion
    }
}
