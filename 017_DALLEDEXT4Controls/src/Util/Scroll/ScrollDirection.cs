/*
 * Direction of a scroll step: Forward or Reverse.
 */
namespace DALLEDEX.T4Controls.Util.Scroll
{
    enum ScrollDirection
    {
        Forward,
        Reverse,
    }
}
