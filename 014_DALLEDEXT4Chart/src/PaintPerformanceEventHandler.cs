/*
 * Handler signature for events that carry PaintPerformanceEventArgs.
 */
namespace DALLEDEX.T4Chart
{
    public delegate void PaintPerformanceEventHandler(object sender, PaintPerformanceEventArgs e);
}
