/*
 * Chart options: gap handling (zero or interpolate) and a three-level quality mode.
 */
namespace DALLEDEX.T4Chart.ComparativeChart.Chart {
    enum GapHandling { Zero, Interpolate }

    enum QualityMode { Standard, Selective, Complete }

}
