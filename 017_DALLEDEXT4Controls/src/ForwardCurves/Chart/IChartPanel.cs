/*
 * A forward-curve chart panel reports its axis widths and its data value range. It takes its place
 * in the shared chart layout by panel index, and paints itself.
 */
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Controls.ForwardCurves.Chart
{
    interface IChartPanel
    {
        string Title { get; set; }
        int GetLeftAxisWidth(PaintArgs p);
        int GetRightAxisWidth(PaintArgs p);
        Range<decimal> DataValueRange { get; }
        void UpdateLayout(ForwardCurvePriceChart.ChartLayout chartLayout, int panelIndex, PaintArgs p);
        void Paint(PaintArgs p);
    }
}
