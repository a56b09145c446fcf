/*
 * A clickable chart area, tied to a series index and category index.
 */
namespace DALLEDEX.T4Chart.ComparativeChart.Chart {
    interface IHitRegion {
        bool HitTest(int x, int y);
        object Id { get; }
        int SeriesIdx { get; }
        int CategoryIdx { get; }
    }
}
