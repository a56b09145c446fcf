/*
 * Builds traded-volume comparison data for several markets on a comparative chart panel, and
 * exposes the comparison as a configurable object. OnInitChart sets the value axis and line
 * options. OnReComputeData and OnUpdateData both rebuild the chart's data model from scratch,
 * using the panel's comparison type and its bar data per market. In Current mode one series holds
 * each market's last-bar volume. In the two historical modes each market gets its own series,
 * aligned to a shared list of time intervals, and GetMinHistoricalIntervals reports how many
 * intervals those modes need preloaded.
 */
using System;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.ComparativeChart.Chart;
using DALLEDEX.T4Chart.ComparativeChart.Chart.Data;
using DALLEDEX.T4Chart.MarketData;
using DataPoint = DALLEDEX.T4Chart.ComparativeChart.Chart.Data.DataPoint;
using DataSeries = DALLEDEX.T4Chart.ComparativeChart.Chart.Data.DataSeries;

namespace DALLEDEX.T4Chart.ComparativeChart.Studies
{
    /// <summary>
    /// Class for adding Volume chart to Comparative chart
    /// </summary>
    [Comparison(nameof(Strings.Volume), 10, nameof(Strings.Volume), "Compares traded volume of multiple markets.",false)]
    [Configurable("VOLUME", "Volume.")]
    class VolumeComparison : Comparison, IConfigurable
    {
        #region Constructors

        /// <summary>
        /// Creates new VolumeComparison instance
        /// </summary>
        /// <param name="panel"></param>
        public VolumeComparison(ChartPanel panel, ChartPlot chart)
            : base(panel, chart)
        {
        }

        #endregion

        #region Public methods

        #region IConfigurable implementation

        /// <summary>
        /// Object Name
        /// </summary>
        public string ObjectName
        {
            get { return "VOLUME"; }
        }

        /// <summary>
        /// Object ID
        /// </summary>
        public string ObjectId
        {
            get { return Id; }
        }

        /// <summary>
        /// Object Category
        /// </summary>
        public string Category
        {
            // The category comes from the owning panel, so it follows whatever the panel reports.
            get { return Panel.Category; }
        }

        /// <summary>
        /// Property filter
        /// </summary>
        /// <param name="propertyname"></param>
        /// <returns></returns>
        public bool FilterProperty(string propertyname)
        {
            return false;
        }

        /// <summary>
        /// Check if property is enabled
        /// </summary>
        /// <param name="propertyname"></param>
        /// <returns></returns>
        public bool IsEnabled(string propertyname)
        {
            return true;
        }
        #endregion

        #endregion

        #region Non-Public methods

        /// <summary>
        /// Called when the chart is initialized
        /// </summary>
        protected override void OnInitChart()
        {
            // initialize chart options
            var options = Chart.ChartOptions;
            // Clears only the CropAtZero flag with AND-NOT, leaving any other scale behavior flags
            // as they were.
            options.ValueAxis.ScaleOptions.BehaviorOptions &= ~ValueScaleOptions.ScaleBehavior.CropAtZero;
            // Axis labels show whole numbers with group separators, e.g. 12345.7 shows as "12,346"
            // under an English culture.
            options.ValueAxis.LabelFormatSpec = "{0:N0}";

            // Missing bars become empty points in the historical series, and this makes lines
            // interpolate across them.
            options.LineChartOptions.GapHandling = GapHandling.Interpolate;
        }

        protected override void OnReComputeData()
        {
            // A recompute performs the same full rebuild as a data update.
            OnUpdateData();
        }

        /// <summary>
        /// Called when data should be updated
        /// </summary>
        protected override void OnUpdateData()
        {
            var dataModel = Chart.DataModel;

            // Clearing first makes every call replace the series rather than append, and leaves an
            // empty chart when there are no markets.
            dataModel.Clear();

            if (Markets == null || Markets.Count == 0)
                return;

            // Any comparison type other than the three handled here leaves the data model empty.
            if (Panel.ComparisonType == ComparisonType.Current)
            {
                var data = new DataSeries("Volume");
                dataModel.Add(data);

                foreach (IMarket market in Markets)
                {
                    var bars = Panel.GetBarData(market);
                    var bar = bars.GetLastBar();
                    if (bar != null)
                    {
                        // Each market contributes one point, labeled with its description, in the
                        // order of Markets.
                        data.Add(bar.Volume, market.Description);
                    }
                    else
                    {
                        // An empty point keeps the point positions matched to the market order
                        // when a market has no bar.
                        data.Add(DataPoint.Empty);
                    }
                }
            }
            else if (Panel.ComparisonType == ComparisonType.HistLine ||
                     Panel.ComparisonType == ComparisonType.HistBars)
            {
                // All markets use this one interval list, so each series gets dates.Count points
                // and index i means the same time in every series.
                var dates = GetHistoryTimeIntervals();

                foreach (var market in Markets)
                {

                    var bars = Panel.GetBarData(market);
                    var data = new DataSeries(market.Description);
                    dataModel.Add(data);

                    // process bars
                    for (int i = 0; i < dates.Count; i++)
                    {
                        // Bars are looked up by interval time; a null result means the market has
                        // no bar for that interval.
                        var bar = bars[dates[i]];
                        if (bar != null)
                        {
                            // The point label is the bar time in the long interval format.
                            data.Add(bar.Volume, Panel.Args.FormatTime(bar.Time, DataLoadArgs.IntervalFormatType.Long));
                        }
                        else
                        {
                            data.Add(DataPoint.Empty);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gets minimum number of historical intervals to preload
        /// </summary>
        public override int GetMinHistoricalIntervals()
        {
            switch (Panel.ComparisonType)
            {
                case ComparisonType.Current: return 1;
                // Both historical modes preload HistoryDepth intervals; with a depth of 20, twenty
                // intervals are requested.
                case ComparisonType.HistBars: return Panel.GlobalChartOptions.HistoryDepth;
                case ComparisonType.HistLine: return Panel.GlobalChartOptions.HistoryDepth;
            }
            // Unhandled comparison types ask for no preload.
            return 0;
        }

        /// <summary>
        /// Gets formatted value
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public override string GetFormattedValue(double value)
        {
            // F0 rounds to a whole number without group separators, e.g. 1234.6 becomes "1235".
            return string.Format("{0:F0}", value);
        }
        #endregion

    }
}
