/*
 * Bit flags for value scale behavior that combine with |, plus a separate flag set for the
 * optional scale settings on offer.
 */
using System;

namespace DALLEDEX.T4Chart
{
    [Flags]
    public enum ScaleBehavior
    {
        None = 0,
        ScaleTight = 1,
        ScaleLogarithmic = 2,
        ScaleReversed = 4,
        ScaleSymmetric = 8,
        ScaleCrossesZero = 16,
        PlotToBaseline = 32,
        AutoScale = 64,
        CropAtZero = 128
}

    [Flags]
    enum ScaleOptitionalFeatures
    {
        None = 0,
        EnableOptimalScaleOption = 1,
        EnableLogScaleOption = 2,
        EnableDecimalsOption = 4
    }
}
