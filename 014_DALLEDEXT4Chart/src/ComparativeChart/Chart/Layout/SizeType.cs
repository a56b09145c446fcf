/*
 * Three sizing modes for layout items: fixed, expanding or dependent.
 */
namespace DALLEDEX.T4Chart.ComparativeChart.Chart.Layout {
    enum SizeType { Fixed, Expand, Dependent }
}
