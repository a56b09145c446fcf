/*
 * Summary layouts, each with display text: stacked vertically or laid out horizontally, anchored
 * at one of four corners. The first four are vertical and the last four horizontal, in the same
 * corner order.
 */
using System.ComponentModel;

namespace DALLEDEX.T4Chart
{
    enum SummaryArrangement
    {
        #region Values

        [Description("Veritcally - Top Left")]
        VertTopLeft,

        [Description("Veritcally - Top Right")]
        VertTopRight,

        [Description("Veritcally - Bottom Left")]
        VertBottomLeft,

        [Description("Veritcally - Bottom Right")]
        VertBottomRight,

        [Description("Horizontally - Top Left")]
        HorizTopLeft,

        [Description("Horizontally - Top Right")]
        HorizTopRight,

        [Description("Horizontally - Bottom Left")]
        HorizBottomLeft,

        [Description("Horizontally - Bottom Right")]
        HorizBottomRight

        #endregion
    }
}
