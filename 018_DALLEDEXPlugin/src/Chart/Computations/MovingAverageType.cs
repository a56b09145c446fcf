/*
 * Lists the moving average kinds offered to the chart computations, each tagged with a Description
 * attribute holding a readable label.
 */
using System.ComponentModel;

namespace DALLEDEX.Plugin.Chart.Computations
{
    /// <summary>
    /// Enumeration of moving average types
    /// </summary>
    public enum MovingAverageType
    {
        /// <summary>
        /// Declaration order sets the underlying integer values: SMA is 0 and Adaptive is 11.
        /// Inserting or reordering entries changes the number behind every later name.
        /// </summary>
        [Description("Simple Moving Average (SMA)")]
        SMA,
        [Description("Exponential Moving Average (EMA)")]
        EMA,
        [Description("Smoothed Moving Average (SMMA)")]
        SMMA,
        [Description("")]
        ZeroLagEMA,
        [Description("Linear Weighted Moving Average (WMA)")]
        LWMA,
        [Description("Wilder SMA (WWMA)")]
        WilderMA,
        [Description("Least Square Moving Average (LSMA)")]
        LSMA,
        [Description("")]
        EPMA,
        [Description("Trinagular Moving Average (TMA)")]
        TMA,
        [Description("")]
        SWMA,
        [Description("Hull Moving Average (HMA)")]
        HMA,
        [Description("Adaptive Moving Average (AMA)")]
        Adaptive,
    }
}
