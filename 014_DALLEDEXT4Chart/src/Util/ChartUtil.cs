namespace DALLEDEX.T4Chart.Util
{
    internal static class ChartUtil
    {
        /// <summary>
        /// The range of points a study paints: those in the plot range and one more on each
        /// side, so lines run to the plot's edges.
        /// </summary>
        public static readonly DALLEDEX.T4Grid.Types.RangeType RangeType = DALLEDEX.T4Grid.Types.RangeType.Extended;
    }
}
