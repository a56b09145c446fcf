/*
 * Line patterns: solid, dashed or dotted.
 */
namespace DALLEDEX.T4Chart
{
    internal enum LineStyle
    {
        Solid,
        Dash,
        Dot
    }
}
