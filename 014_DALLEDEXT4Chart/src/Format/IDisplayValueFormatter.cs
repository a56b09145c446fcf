/*
 * Turns a double into its display string.
 */
namespace DALLEDEX.T4Chart.Format {
    interface IDisplayValueFormatter {
        string FormatValue(double value);
    }
}
