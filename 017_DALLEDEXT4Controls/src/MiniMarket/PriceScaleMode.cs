/*
 * Whether the mini-market price scale is set automatically or manually.
 */
namespace DALLEDEX.T4Controls.MiniMarket
{
    public enum PriceScaleMode
    {
        Automatic,
        Manual
    }
}
