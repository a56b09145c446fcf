/*
 * Enumerations selecting the comparison chart's view dimension, plot kind and series stacking
 * mode.
 */
namespace DALLEDEX.T4Chart.ComparativeChart.Chart {
    enum ComparisonChartViewType { View2D, View3D, View3DComparative }

    enum ComparisonPlotType { None, BarChart, ColumnChart, LineChart, AreaChart, PieChart, Custom }

    enum ComparisonSeriesPlotType { Regular, Stacked, PercentStacked }
}
