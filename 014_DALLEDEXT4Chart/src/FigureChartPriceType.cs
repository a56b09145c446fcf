/*
 * Price that figure charts are built from: Close, or HighLow.
 */
using System.ComponentModel;

namespace DALLEDEX.T4Chart
{
    public enum FigureChartPriceType
    {
        [Description("Close")]
        Close,
        [Description("High/Low")]
        HighLow
    }
}
