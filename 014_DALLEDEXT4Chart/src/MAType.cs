/*
 * Moving average kinds, each tagged with a Description attribute for display. Members take
 * implicit values 0 to 11 in declaration order, so inserting one shifts the numbers of every
 * member after it.
 */
using System.ComponentModel;

namespace DALLEDEX.T4Chart
{
    public enum MAType
    {
        [Description("Simple Moving Average (SMA)")]
        SMA, // simple moving average

        [Description("Exponential Moving Average (EMA)")]
        EMA, // exponential moving average

        [Description("Smoothed Moving Average (SMMA)")]
        SMMA,

        [Description("")]
        ZeroLagEMA,

        [Description("Linear Weighted Moving Average (WMA)")]
        LWMA, // linear weighted moving average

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
