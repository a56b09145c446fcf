/*
 * Study kinds: Overlay, Indicator or Window; StudyCategory tags refer to these.
 */
namespace DALLEDEX.T4Chart
{
    public enum StudyType
    {
        Overlay,
        Indicator,
        Window
}
}
