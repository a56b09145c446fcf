/*
 * Selects the mini-market view: depth, trade history or volume profile.
 */
namespace DALLEDEX.T4Controls.MiniMarket
{
    public enum MiniMarketDisplayType
    {
        Depth,
        History,
        VolumeProfile
    }
}
