/*
 * Ordered user levels, from Minimal at 0 up to NonUser at 5.
 */
namespace DALLEDEX.T4Controls.SpreadMatrix
{
    public enum ConfigUserLevel
    {
        Minimal = 0,
        Basic = 1,
        Advanced = 2,
        Beta = 3,
        Developer = 4,
        NonUser = 5
    }
}
