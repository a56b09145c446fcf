/*
 * Where the value scale is drawn: left, right, both sides or hidden.
 */
namespace DALLEDEX.T4Controls.MiniMarket
{
    internal enum ValueScalePosition
    {
        Left,
        Right,
        Both,
        Hidden
    }
}
