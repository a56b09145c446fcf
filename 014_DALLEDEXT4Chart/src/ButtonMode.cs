/*
 * Three button states: None, ButtonHighlight or ButtonDown.
 */
namespace DALLEDEX.T4Chart
{
    enum ButtonMode
    {
        None,
        ButtonHighlight,
        ButtonDown
    }
}
