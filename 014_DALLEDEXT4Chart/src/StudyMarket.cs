/*
 * Choice of the primary or secondary market for a study.
 */
namespace DALLEDEX.T4Chart
{
    public enum StudyMarket
    {
        Primary,
        Secondary
    }
}
