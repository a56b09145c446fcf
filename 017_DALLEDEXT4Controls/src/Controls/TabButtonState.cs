/*
 * Visual states a tab button can be drawn in, from idle to active.
 */
namespace DALLEDEX.T4Controls.Controls
{
    enum TabButtonState
    {
        None,
        Hover,
        Pressed,
        Active
    }
}
