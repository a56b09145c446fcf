/*
 * Fan line layouts: Custom, Fibbonacci or SpeedLines.
 */
namespace DALLEDEX.T4Chart
{
    public enum FanLineType
    {
        Custom,
        Fibbonacci,
        SpeedLines
    }
}
