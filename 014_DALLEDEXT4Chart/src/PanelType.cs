/*
 * Which chart panel an item may use: Any, Primary or Secondary.
 */
namespace DALLEDEX.T4Chart
{
    public enum PanelType
    {
        Any,
        Primary,
        Secondary
    }
}
