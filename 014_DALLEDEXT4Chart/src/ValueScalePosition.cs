/*
 * Value scale placement: Left, Right, Both or Hidden, valued 0 to 3.
 */
namespace DALLEDEX.T4Chart
{
    public enum ValueScalePosition
    {
        Left = 0,
        Right = 1,
        Both = 2,
        Hidden = 3
    }
}
