/*
 * Lists the drawing tools a user can pick on the chart. Some members carry a ChartTool attribute
 * that sets PanelType, SnapToBar or SnapToScale. Members without one, such as Pointer and Line,
 * set none of these.
 */
using DALLEDEX.T4Chart.UserObjects;

namespace DALLEDEX.T4Chart
{
    public enum ChartTool
    {
        #region Values

        Pointer,

        Crosshair,

        Line,

        [ChartTool(SnapToScale = SnapToScale.Both)]
        Channel,

        /// <summary>
        /// FanLines and TrendLine are the only tools set to PanelType.Any.
        /// </summary>
        [ChartTool(PanelType = PanelType.Any, SnapToBar = SnapToBar.Always)]
        FanLines,

        SpeedLines,

        Scale,

        Ellipse,

        Annotation,

        /// <summary>
        /// HorizontalLine snaps to the price scale only; VerticalLine below explicitly sets no
        /// scale snapping.
        /// </summary>
        [ChartTool(SnapToScale = SnapToScale.Price)]
        HorizontalLine,

        [ChartTool(SnapToScale = SnapToScale.None)]
        VerticalLine,

        [ChartTool(PanelType = PanelType.Primary, SnapToScale = SnapToScale.Both)]
        DiagonalLineUp,

        [ChartTool(PanelType = PanelType.Primary, SnapToScale = SnapToScale.Both)]
        DiagonalLineDown,

        [ChartTool(PanelType = PanelType.Primary, SnapToBar = SnapToBar.Always)]
        AndrewsPitchfork,

        [ChartTool(PanelType = PanelType.Primary, SnapToBar = SnapToBar.Always)]
        RegressionChannel,

        Arrow,

        Marker,

        [ChartTool(SnapToScale = SnapToScale.Both)]
        FixedScale,

        [ChartTool(PanelType = PanelType.Primary, SnapToBar = SnapToBar.Always)]
        FibonacciExtension,

        /// <summary>
        /// FibonacciRetracement is the only tool using SnapToBar.FirstPoint; every other SnapToBar
        /// setting here is Always.
        /// </summary>
        [ChartTool(PanelType = PanelType.Primary, SnapToBar = SnapToBar.FirstPoint)]
        FibonacciRetracement,

        [ChartTool(PanelType = PanelType.Any, SnapToBar = SnapToBar.Always)]
        TrendLine,

        [ChartTool(SnapToScale = SnapToScale.Both)]
        Box,

        [ChartTool(PanelType = PanelType.Primary, SnapToBar = SnapToBar.Always)]
        GannAngles,

        [ChartTool(PanelType = PanelType.Primary, SnapToBar = SnapToBar.Always)]
        PriceMeasure,

        /// <summary>
        /// The last three tools snap to the time scale only.
        /// </summary>
        [ChartTool(SnapToScale = SnapToScale.Time)]
        FibonacciTimeZones,

        [ChartTool(SnapToScale = SnapToScale.Time)]
        InfoBox,

        [ChartTool(SnapToScale = SnapToScale.Time)]
        AVWAP

        #endregion
    }
}
