/*
 * Which scrollbars apply; Both is the OR of Horizontal and Vertical.
 */
namespace DALLEDEX.T4Controls.Util.Scroll
{
    enum Scrollbars
    {
        None            = 0x00,
        Horizontal      = 0x01,
        Vertical        = 0x02,
        Both            = Horizontal | Vertical
    };
}
