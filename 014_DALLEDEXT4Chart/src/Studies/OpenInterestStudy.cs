/*
 * Plots the bar data's open interest series as a line in its own panel and also publishes that
 * series as a data source. A static constructor builds one shared data definition whose single
 * field reads each OpenInterest record's Value, and painting passes that same field to
 * DrawLinePlot. The scale range, time range and summary all read BarData.OpenInterestValues
 * directly. Update, recompute and reset do nothing because no values are derived. The base class's
 * UnderlyingDataUpdated notification is forwarded to subscribers as DataSourceUpdated.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.ComponentModel;

using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Studies;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Controls;


namespace DALLEDEX.T4Chart.Studies
{
    [Study("OI",
        "Open Interest",
        StudyType.Indicator,
        StudyCategory.PriceAndVolume,
        Description = "Show the open interest in the market.",
        Enabled = true
        )]
    [Configurable("Open Interest Study",
        "Displays open interest in the market.",
        UserDefaults = true)]
    internal class OpenInterestStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        #region Fields
        /// <summary>
        /// Shared by every instance and built once in the static constructor; IDataProvider
        /// consumers see it through DataDefinition.
        /// </summary>
        private static readonly DataDefinition DataDef;
        /// <summary>
        /// Selects OpenInterest.Value. It is both the only field of DataDef and the value extractor
        /// used when drawing, so the plot and the data source report the same number.
        /// </summary>
        private static DataField<OpenInterest, double> mOIField;

        /// <summary>
        /// Read by DrawChartPlot on each paint, so a change takes effect on the next repaint.
        /// </summary>
        private Color mLineColor = Color.DarkOrange;
        private int mLineThickness = 1;
        #endregion

        #region Events
        /// <summary>
        /// Raised whenever the base reports UnderlyingDataUpdated, with the same event args.
        /// </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        #endregion

        #region Properties

        [PropertyConfig("Display Summary",
            "Whether to display the summary information for this study or not.",
            CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display Open Interest Value",
            "Display the open interest value.",
            CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayOISummary { get; set; } = true;

        #endregion

        #region Constructors

        public OpenInterestStudy(
            ChartPanel chart, 
            BarInterval interval, 
            IMarket market, 
            String restoreID) : 
            base(chart, interval, market, restoreID, String.Empty)
        {
            // Forwards the base notification so IDataProvider subscribers learn when the open
            // interest series changes.
            UnderlyingDataUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                // A subscriber's exception is traced and swallowed here, so it does not propagate
                // back into the code that raised UnderlyingDataUpdated.
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace(
                        "OpenInterestStudy.OnDataSourceUpdated(), " +
                        "Event handler raised an unhandled exception: {0}",
                        ex);
                }
            }
        }


        #endregion

        #region IConfigurable Members

        [PropertyConfig("Custom Label",
           "Custom label for this study.",
           0)]
        [DefaultValue("")]
        [DefaultOverridable(false)]
        public string Label
        {
            // Get and set are asymmetric: setting an empty label stores an empty CustomLabel, but
            // reading it back returns the default name "Open Interest" via StudyName.
            get { return StudyName; }
            set { CustomLabel = value; }
        }

        [PropertyConfig("Line Color",
            "The color to the lines of this study.")]
        [DefaultValue(typeof(Color), "DarkOrange")]
        public Color LineColor
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }

        [PropertyConfig("Line Thickness",
            "The thickness of the line.",
            MinValue = 0,
            MaxValue = 7)]
        [DefaultValue(1)]
        public int LineThickness
        {
            get { return mLineThickness; }
            set { mLineThickness = value; }
        }

        #endregion

        #region StudyBase Members

        public override string Id
        {
            get { return UniqueId.ToString(); }
        }

        public override string StudyName
        {
            get
            {
                if (CustomLabel == String.Empty)
                {
                    return "Open Interest";
                }
                else
                {
                    return CustomLabel;
                }
            }
        }

        /// <summary>
        /// Gives three results: an empty summary when summaries are off, a name-only line when
        /// there is no data or the value display is off, and otherwise the name followed by one
        /// open interest value.
        /// </summary>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
            {
                return Summary.Empty;
            }

            var data = BarData.OpenInterestValues;

            if (data.Count == 0 || !DisplayOISummary)
            {
                return new Summary(SummaryIcon.Line, StudyName, LineColor);
            }

            OpenInterest val = null;

            // DateTime.MaxValue means "no specific time", so the latest value is shown instead of
            // the nearest one.
            if (time != DateTime.MaxValue)
            {
                val = data.GetNearestItem(time);
            }
            else
            {
                val = data.GetLastItem();
            }

            return new Summary(SummaryIcon.Line,
                String.Format("{0}  {1}", StudyName, val.Value),
                LineColor);
        }

        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Separate; }
        }

        public override IValueScale CreateValueScale()
        {
            var options = new ValueScaleOptions();
            var scale = new ValueScale(Panel, options);
            // Both options are bitwise OR'd onto whatever optional features the scale already has,
            // rather than replacing them.
            scale.OptionalFeatures |= ScaleOptitionalFeatures.EnableOptimalScaleOption |
                                      ScaleOptitionalFeatures.EnableLogScaleOption;

            return scale;
        }


        /// <summary>
        /// Starts from an empty range and widens it by each open interest value inside the time
        /// range. For values 120, 95 and 140 the result spans 95 to 140. If no points fall in the
        /// range, Empty is returned.
        /// </summary>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            if (range.IsEmpty)
            {
                return Range<double>.Empty;
            }

            var data = BarData.OpenInterestValues;
            var valueRange = Range<double>.Empty;

            foreach (var item in data.PointsBetween(range, RangeType.InRange))
            {
                valueRange = valueRange.Expanded(item.Value);
            }

            return valueRange;
        }

        public override TimeRange GetTimeRange()
        {
            return BarData.OpenInterestValues.SeriesTimeRange;
        }

        /// <summary>
        /// Zero because each plotted point is a raw stored value and needs no earlier bars.
        /// </summary>
        public override int PreceedingIntervals
        {
            get { return 0; }
        }

        /// <summary>
        /// No work is needed: the plotted series lives in BarData and nothing is computed from it.
        /// </summary>
        protected override void OnUpdateStudy()
        {
        }

        protected override void OnRecomputeStudy()
        {
        }

        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }
        protected override void OnResetStudy()
        {
        }
        #endregion

        #region IConfigurable Members

        public string ObjectName
        {
            get { return StudyName; }
        }

        public string ObjectId
        {
            get { return Id; }
        }

        #endregion

        #region IConfigurable2 Members

        public string Category
        {
            get
            {
                return Panel.Category;
            }
        }

        public IConfigCategory ConfigCategory
        {
            get { return Panel.ConfigCategory; }
        }

        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        public bool IsEnabled(string propertyname)
        {
            // DisplayOISummary is only editable while DisplaySummary is on, which matches
            // GetSummary checking DisplaySummary first. All other properties fall through to the
            // base rule.
            switch (propertyname)
            {
                case "DisplayOISummary":
                    return DisplaySummary;
            }
            return IsPropertyEnabled(propertyname);
        }
        #endregion

        #region Rendering
        private void DrawChartPlot(PaintArgs p)
        {
            // A buffered paint redraws everything, so stale hit-test entries from the previous
            // drawing are cleared first.
            if (p.IsBuffered)
            {
                ClearHitCache();
            }

            // Nothing is drawn, and the graphics state is left untouched, when there is no plot
            // area.
            if (p.PlotRange.IsEmpty)
            {
                return;
            }

            // Saving here and restoring in the finally block keeps any state changed during
            // drawing from leaking into later painting, even if drawing throws.
            var save = p.Graphics.Save();
            try
            {
                // The pen is added to this collection so it is disposed when the using block
                // exits, including on exceptions.
                using (var disposables = new DisposableCollection())
                {
                    // The thickness comes from LineThickness, which the configuration limits to 0
                    // through 7. Round end caps are set on the pen.
                    var chartPen = new Pen(mLineColor,
                                           mLineThickness)
                    {
                        EndCap = LineCap.Round
                    };
                    disposables.Add(chartPen);

                    this.DrawLinePlot(p,
                        chartPen,
                        BarData.OpenInterestValues,
                        mOIField);
                }
            }
            catch (Exception e)
            {
                // Rendering errors are traced and not rethrown, so the rest of the chart still
                // paints.
                Tracing.ErrorTrace("OpenInterestStudy.DrawChartPlot(), "                                 
                                    + "Exception during rendering: {0}",
                                    e.ToString());
            }
            finally
            {
                p.Graphics.Restore(save);
            }
        }
        #endregion

        static OpenInterestStudy()
        {
            // The selector maps each OpenInterest record to its Value. The field is named "OI"
            // with the format string "{0}".
            mOIField = new DataField<OpenInterest, double>("OI",
                value => value.Value,
                true,
                "{0}",
                false);

            DataDef = new DataDefinition("OpenInterest", typeof(OpenInterest));
            DataDef.AddDataField(mOIField);
        }

        #region IDataProvider Members

        public DataDefinition DataDefinition
        {
            get { return DataDef; }
        }

        public IDataSource Data
        {
            // Returns the same series that is plotted and summarised, so consumers and the chart
            // stay consistent.
            get { return BarData.OpenInterestValues; }
        }
        #endregion
    }

}
