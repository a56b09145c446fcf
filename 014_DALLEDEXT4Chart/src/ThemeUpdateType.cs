/*
 * Theme refresh choices: None, IfThemeChanged or Force.
 */
namespace DALLEDEX.T4Chart
{
    public enum ThemeUpdateType
    {
        None,
        IfThemeChanged,
        Force
    }
}
