/*
 * Bar chart styles with display text. The first four carry no role requirement, while HeikenAshi,
 * Renko and PointAndFigure require UserRole.Standard.
 */
using System.ComponentModel;
using DALLEDEX.T4Chart.Configuration;

namespace DALLEDEX.T4Chart
{
    public enum BarChartType
    {
        #region Values

        [Description("Candlestick")] CandleStick,

        [Description("OHLC")] OHLCBar,

        [Description("Line")] Line,

        [Description("HLC")] HLCBar,

        [Description("Heiken Ashi")]
        [RequiresRole(UserRole.Standard)]
        HeikenAshi,

        [Description("Renko")]
        [RequiresRole(UserRole.Standard)]
        Renko,

        [Description("Point and Figure")]
        [RequiresRole(UserRole.Standard)]
        PointAndFigure,

        #endregion
    }
}
