using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Overlay that plots a simple moving average of the typical bar price, taken from
    /// BarMovingAverage, over the price bars, in one color or in two colors by direction.
    /// </summary>
    [Study("PMA", "Pivot Moving Average (PMA)", StudyType.Overlay, StudyCategory.Overlay,
        Description = "Combination of pivot point calculation and simple moving average.", Enabled = true)]
    [Configurable("Pivot Moving Average", "Displays a pivot moving average overlayed over the price bars.", UserDefaults = true)]
    internal class PMAStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        #region defaults

        public const int DefaultPeriods = 10;

        #endregion

        #region private members
        /// <summary>
        /// The number of periods to use in the pivot moving average calculation.
        /// </summary>
        private int mPeriods = DefaultPeriods;

        /// <summary>
        /// The color of the line.
        /// </summary>
        private Color mLineColor = Color.Blue;

        /// <summary>
        /// The line thickness of the line.
        /// </summary>
        private int mLineThickness = 1;

        /// <summary>
        /// the colormode to use.
        /// </summary>
        [PropertyConfig("Color Mode", "How to apply color to the line plot.")]
        [DefaultValue(LineColorMode.SingleColor)]
        public LineColorMode LineColorMode { get; set; } = LineColorMode.SingleColor;

        /// <summary>
        /// The color for a rising line (two color)
        /// </summary>
        [PropertyConfig("Rising Color", "Line color when the line is rising.")]
        [DefaultValue(typeof(Color), "Blue")]
        public Color RisingLineColor { get; set; } = Color.Blue;

        /// <summary>
        /// The color for a falling line (two color);
        /// </summary>
        [PropertyConfig("Falling Color", "Line color when the line is falling.")]
        [DefaultValue(typeof(Color), "Red")]
        public Color FallingLineColor { get; set; } = Color.Red;

        /// <summary>
        /// The pivot moving average computation.
        /// </summary>
        private BarMovingAverage mMA = null;

        /// <summary>
        /// The moving average data.
        /// </summary>
        private DataSeries mData = new DataSeries();

        #endregion

        #region constructor

        public PMAStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, "PMA")
        {
            // Forwards updates of the series to the IDataProvider event, so consumers see this
            // study as the sender and not the inner DataSeries.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Raises DataSourceUpdated. An exception thrown by a subscriber is traced and swallowed so
        /// it cannot break the study's update path.
        /// </summary>
        void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception exc)
                {
                    Tracing.ErrorTrace("PMAStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", exc);
                }
            }
        }

        #endregion

        #region parameters

        /// <summary>
        /// Display summary information.
        /// </summary>
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        /// <summary>
        /// Display moving average value.
        /// </summary>
        [PropertyConfig("Display MA Value", "Display the moving average value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayMASummary { get; set; } = true;

        /// <summary>
        /// The study bar size.
        /// </summary>
        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize
            {
            get { return BarInterval; }
            set { BarInterval = value; }
            }

        /// <summary>
        /// Custom label for this study.
        /// </summary>
        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("PMA")]
        [DefaultOverridable(false)]
        public string Label
            {
            get {  return CustomLabel; }
            set
                {
                // An empty label falls back to "PMA", so StudyName and the summary never start
                // with a bare "(periods)".
                if (value == string.Empty)
                    value = "PMA";
                CustomLabel = value;
                OnConfigChanged();
                }
            }

        /// <summary>
        /// Gets/sets the number of periods to use in the moving average calculation.
        /// </summary>
        [PropertyConfig("Periods", "The number of periods to use in computing the moving average.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(DefaultPeriods)]
        public int Periods
            {
            get { return mPeriods; }
            set
                {
                // The change check is taken before the assignment. Setting the same value skips
                // the full recompute but still raises OnConfigChanged.
                bool changed = (mPeriods != value);
                mPeriods = value;
                if(changed)
                    {
                    // Dropping the computation makes the next OnUpdateStudy build a new
                    // BarMovingAverage with the new period count; a plain Update would keep the
                    // old window length.
                    mMA = null;
                    RecomputeStudy();
                    }
                OnConfigChanged();
                }
            }

        /// <summary>
        /// Gets/sets the color of the line to display.
        /// </summary>
        [PropertyConfig("Line Color", "The color to the lines of this study.")]
        [DefaultValue(typeof(Color), "Blue")]
        public Color LineColor
            {
            get { return mLineColor; }
            // Color and thickness are read only at paint time, so changing them needs no
            // recompute.
            set { mLineColor = value; }
            }

        /// <summary>
        /// Gets/sets the thickness of the line to display.
        /// </summary>
        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7)]
        [DefaultValue(1)]
        public int LineThickness
            {
            get { return mLineThickness; }
            set { mLineThickness = value; }
            }
        #endregion

        #region Study Overrides

        /// <summary>
        /// Unique id for this study.
        /// </summary>
        public override string Id {  get { return UniqueId.ToString(); } }

        /// <summary>
        /// The name of this study.  Used in auto-trendline.
        /// </summary>
        public override string StudyName { get { return string.Format("{0}({1})", Label, mPeriods); } }

        /// <summary>
        /// Gets the summary for this study, which adds the moving average value.
        /// </summary>
        /// <returns>The moving average summary.</returns>
        protected override Summary GetSummary(DateTime time )
        {
            // With the summary off, Summary.Empty is returned and the rest, including the value
            // lookup, is skipped.
            if(!DisplaySummary)
                return Summary.Empty;

            // With no data yet, only the icon and name are shown, e.g. "PMA(10)".
            if (mData.Count == 0)
                return new Summary(SummaryIcon.Line, StudyName, LineColor);


            BarMovingAverage.MAValue pt = null;
            // DateTime.MaxValue asks for the latest value. Any other time takes the item nearest
            // to it, so times between bars still find a value.
            if(time != DateTime.MaxValue)
                {
                // look up the range at the specified position.
                pt = mMA.Data.GetNearestItem(time) as BarMovingAverage.MAValue;
                }
            else
                {
                // get the last value.
                pt = mMA.Data.GetLastItem() as BarMovingAverage.MAValue;
                }

            // With the value enabled the text reads like "PMA(10)  1234.50", with two spaces
            // between the name and the price.
            if (DisplayMASummary)
                {
                var vval = GetFormattedPrice(pt.MA);
                return new Summary(SummaryIcon.Line, string.Format("{0}  {1}", StudyName, vval), LineColor );
                }
            return new Summary(SummaryIcon.Line, string.Format("{0}", StudyName ), LineColor);
            }

        /// <summary>
        /// Get the default study position.
        /// </summary>
        public override StudyPosition DefaultPosition {  get { return StudyPosition.Overlay; } }

        /// <summary>
        /// Create an associated value scale.  Overlay studies do not support this.
        /// </summary>
        public override IValueScale CreateValueScale() { throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies."); }

        /// <summary>
        /// Gets the price range for the specified range of data.
        /// </summary>
        /// <param name="range">The range to get the value for.</param>
        /// <returns>
        /// The price range.
        /// </returns>
        public override Range<double> GetScaleValueRange(TimeRange range)
            {
            // An empty range means this overlay does not widen the price scale; the price bars
            // alone set the vertical range.
            return Range<double>.Empty;
            }

        /// <summary>
        /// Data is the same series as mData. It is exposed through the interface property here.
        /// </summary>
        public override TimeRange GetTimeRange()
            {
            if (Data == null)
                return TimeRange.Empty;
            return Data.TimeRange;
            }

        /// <summary>
        /// The number of points prior to a bar which need to be calculated.
        /// </summary>
        public override int PreceedingIntervals { get { return Periods; } }

        /// <summary>
        /// Update the pivot moving average.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            // The first update, or the first one after Periods changed, builds the computation and
            // runs it over all bars. Later updates only extend it incrementally.
            if (mMA == null)
            {
                var provider = BarDataProvider;
                mMA = new BarMovingAverage(provider, MAType.SMA, MAPriceType.Typical, mPeriods, mData);
                mMA.ReCompute();
            }
            else
            {
                mMA.Update();
            }
        }

        /// <summary>
        /// Recompute the pivot moving average.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            var provider = BarDataProvider;
            // A full recompute always replaces the computation object, so a changed period count
            // or data source takes effect.
            mMA = new BarMovingAverage(provider, MAType.SMA, MAPriceType.Typical, mPeriods, mData);
            mMA.ReCompute();
        }

        /// <summary>
        /// Paint the moving average chart plot.
        /// </summary>
        /// <param name="p">The PaintArgs struct containing all of the paint information.</param>
        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        /// <summary>
        /// Resets the study to its original state.  Typically used when the data source resets.
        /// </summary>
        protected override void OnResetStudy()
        {
            // Only the output series is cleared. The computation object stays in place and is used
            // again by the next update.
            mData.Clear();
        }
        #endregion

        #region IConfigurable2 Members

        public string ObjectName {  get { return StudyName; } }

        public string ObjectId {  get { return Id; } }

        /// <summary>
        /// Get the category on the parent panel for this study.
        /// </summary>
        public string Category { get { return Panel.Category; } }

        public IConfigCategory ConfigCategory { get { return new SimpleConfigCategory( UniqueId, StudyName); } }

        public bool FilterProperty(string propertyname)
            {
            // LineColor is filtered out unless the mode is SingleColor, and the rising and falling
            // colors are filtered out unless the mode is TwoColor. The grid therefore shows only
            // the colors the current mode uses.
            if (propertyname == "LineColor")
                return LineColorMode != LineColorMode.SingleColor;
            if((propertyname == "RisingLineColor")
                ||(propertyname == "FallingLineColor"))
                return LineColorMode != LineColorMode.TwoColor;
            return IsPropertyFiltered(propertyname);
            }

        public bool IsEnabled(string propertyname)
            {
            // The MA value option can be edited only while the summary itself is shown.
            if (propertyname == "DisplayMASummary")
                return DisplaySummary;
            return IsPropertyEnabled(propertyname);
            }
        #endregion

        #region drawing

        private void DrawChartPlot(PaintArgs p)
        {
            // clear the hit cache if the canvas was buffered since we're going to regenerate ALL of the visible points
            if (p.IsBuffered)
                ClearHitCache();

            // Exits when nothing is visible or nothing has been computed. The hit cache above is
            // cleared first, so a buffered repaint never leaves stale hit regions.
            if (p.PlotRange.IsEmpty || mMA == null || mMA.Data.Count == 0)
                return;

            // The graphics state is saved and then restored in finally, so pen and transform
            // changes made while drawing do not leak into later studies. A rendering exception is
            // traced instead of being thrown into the paint loop.
            GraphicsState state = p.Graphics.Save();
            try
            {
                using (var gc = new DisposableCollection())
                    {
                    // SingleColor draws the whole line with one pen. Any other mode passes the
                    // rising and falling pens, so the line's direction picks the color of each
                    // segment.
                    if(LineColorMode == LineColorMode.SingleColor)
                        {
                        var RisingLinePen = new Pen(LineColor, LineThickness);
                        RisingLinePen.EndCap = LineCap.Round;
                        p.GC.Add(RisingLinePen);
                        this.DrawLinePlot(p, RisingLinePen, mMA.Data, mMA.DataDefinition["MA"]);
                        }
                    else
                        {
                        var RisingLinePen = new Pen(RisingLineColor, LineThickness);
                        RisingLinePen.EndCap = LineCap.Round;
                        p.GC.Add(RisingLinePen);
                        var FallingLinePen = new Pen(FallingLineColor, LineThickness);
                        FallingLinePen.EndCap = LineCap.Round;
                        p.GC.Add(FallingLinePen);
                        this.DrawLinePlot(p, RisingLinePen, FallingLinePen, mMA.Data, mMA.DataDefinition["MA"]);
                        }
                    }
            }
            catch (Exception exc)
            {
                Tracing.ErrorTrace("PMAStudy.DrawChartPlot(), Exception during rendering: {0}", exc.ToString());
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }

        #endregion

        #region IDataProvider Members

        /// <summary>
        /// The definition of this data.
        /// </summary>
        public DataDefinition DataDefinition { get { return BarMovingAverage.DataDef; } }

        /// <summary>
        /// The source of the data for this provider.
        /// </summary>
        public IDataSource Data { get { return mData; } }

        /// <summary>
        /// Notification
        /// </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        #endregion
        }
}
