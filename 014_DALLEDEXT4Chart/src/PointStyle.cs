/*
 * Marker shapes for points: circles, squares and triangles, each plain or open, plus four arrow
 * directions.
 */
namespace DALLEDEX.T4Chart
{
    enum PointStyle
    {
        Circle,
        OpenCircle,
        Square,
        OpenSquare,
        Triangle,
        OpenTriangle,
        UpArrow,
        DownArrow,
        LeftArrow,
        RightArrow
    }
}
