/*
 * Export price formats: display price, tick count or cash value.
 */
namespace DALLEDEX.T4Chart.DataExport {
    public enum ExportPriceType {
        DisplayPrice,
        Ticks,
        Cash
    }
}
