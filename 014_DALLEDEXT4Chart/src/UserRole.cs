/*
 * Permission levels from Basic to PowerUser, plus NotAllowed.
 */
namespace DALLEDEX.T4Chart
{
    public enum UserRole
    {
        Basic,
        Standard,
        PowerUser,
        NotAllowed
    }
}
