/*
 * User configuration levels, numbered 0 to 5 from Minimal to NonUser.
 */
namespace DALLEDEX.T4Chart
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
