/*
 * Tree node exposing an integer id and an integer height.
 */
namespace DALLEDEX.T4Chart.MarketProfile.Collections {
    interface ITreeItem {
        int ItemId { get; }
        int ItemHeight { get; }
    }
}
