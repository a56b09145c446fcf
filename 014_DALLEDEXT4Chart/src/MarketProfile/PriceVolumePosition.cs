/*
 * Where price volume is drawn relative to the profile: right, left or behind.
 */
namespace DALLEDEX.T4Chart.MarketProfile {
    public enum PriceVolumePosition {
        Right,
        Left,
        Behind
    }
}
