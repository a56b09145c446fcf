/*
 * Draws a moving average of bar prices as a line over the price chart, using LSMA as its default
 * computation type. A single output DataSeries lives for the whole study, and a BarMovingAverage
 * fills it from the bar data provider. OnUpdateStudy builds that computation and runs it in full
 * when none exists, and otherwise asks it to Update. OnRecomputeStudy, and changes to type, price
 * or periods, rebuild it. Painting draws the computed MA column with one pen or with rising and
 * falling pens, shifted by Offset bars. Updates to the output series are re-raised as this study's
 * DataSourceUpdated event for IDataProvider consumers.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies.Computations;
using Drawing2D = System.Drawing.Drawing2D;
using MAValue = DALLEDEX.T4Chart.Studies.Computations.BarMovingAverage.MAValue;
namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Registers the study as an overlay under the LSMA key and marks it as supported on Renko and
    /// point-and-figure charts.
    /// </summary>
    [Study("LSMA", "Least Squares Moving Average (LSMA)", StudyType.Overlay, StudyCategory.Overlay,
        Description = "Plot of a moving average price of a future over a specified numbers of periods.",
        Enabled = true)]
    [Configurable("Least Squares Moving Average", "Displays a least squares moving average overlayed over the price bars.",
        UserDefaults = true)]
    [ChartTypeSupported(ChartType.Renko, true)]
    [ChartTypeSupported(ChartType.PointAndFigure, true)]
    internal class LSMA : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        /// <summary>
        /// These three settings are passed into every new BarMovingAverage, so their property
        /// setters discard the current computation when they change.
        /// </summary>
        MAType mMAType = MAType.LSMA;
        MAPriceType mPriceType = MAPriceType.Closing;
        int mPeriods = 10;
        /// <summary>
        /// Offset and the line styling are read only at paint time, so changing them never triggers
        /// a recompute.
        /// </summary>
        int mOffset = 0;
        Color mLineColor = Color.LawnGreen;
        int mLineThickness = 1;

        /// <summary>
        /// Null means the computation must be rebuilt; OnUpdateStudy checks this to choose between
        /// a full ReCompute and an incremental Update.
        /// </summary>
        BarMovingAverage mMA = null;
        /// <summary>
        /// Created once and handed to each BarMovingAverage built here, so subscribers to Data keep
        /// the same series object across rebuilds.
        /// </summary>
        DataSeries mData = new DataSeries();

        #region Configuration Properties
        /// <summary>
        /// Any mode other than SingleColor makes DrawChartPlot use the rising and falling pens
        /// instead of LineColor.
        /// </summary>
        [PropertyConfig("Color Mode", "How to apply color to the line plot.")]
        [DefaultValue(LineColorMode.SingleColor)]
        public LineColorMode LineColorMode { get; set; } = LineColorMode.SingleColor;

        [PropertyConfig("Rising Color", "Line color when the line is rising.")]
        [DefaultValue(typeof(Color), "LawnGreen")]
        public Color RisingLineColor { get; set; } = Color.LawnGreen;

        [PropertyConfig("Falling Color", "Line color when the line is falling.")]
        [DefaultValue(typeof(Color), "DeepPink")]
        public Color FallingLineColor { get; set; } = Color.DeepPink;

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public Boolean DisplaySummary { get; set; } = true;

        [PropertyConfig("Display MA Value", "Display the moving average value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public Boolean DisplayMASummary { get; set; } = true;

        public LSMA(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
        : base(chart, interval, market, restoreID, "LSMA")
        {
            // Relays the series' update notifications through this study's own event, with the
            // study rather than the series as sender.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                // A subscriber that throws is traced instead of letting the exception escape into
                // the code that updated the series.
                try { DataSourceUpdated(this, e); }
                catch (Exception ex) { Tracing.ErrorTrace("LSMA.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex); }
            }
        }

        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize { get => this.BarInterval; set => this.BarInterval = value; }

        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("LSMA")]
        [DefaultOverridable(false)]
        public String Label
        {
            get { return CustomLabel; }
            set
            {
                // Only the empty string falls back to the default label; null is stored as given.
                // OnConfigChanged follows because StudyName is built from this label.
                if (value == String.Empty) value = "LSMA";
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("Moving Avg Type", "The type of moving average to compute.")]
        [UserLevel(ConfigUserLevel.NonUser)]
        [DefaultValue(MAType.LSMA)]
        public MAType MAComputationType
        {
            get { return mMAType; }
            set
            {
                // Only a real change clears mMA and recomputes, so assigning the current value
                // costs nothing. Clearing mMA makes OnUpdateStudy build a new BarMovingAverage
                // instead of calling Update on one set up with the old type.
                Boolean DoUpdate = (mMAType != value);
                mMAType = value;
                if (DoUpdate)
                {
                    mMA = null;
                    RecomputeStudy();
                }
            }
        }

        [PropertyConfig("Price Type", "The price to use in computing the simple moving average [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].")]
        [DefaultValue(MAPriceType.Closing)]
        public MAPriceType PriceType
        {
            get { return mPriceType; }
            set
            {
                // Same change check as the type setter: a different price basis needs a fresh
                // computation over all bars.
                Boolean DoUpdate = (mPriceType != value);
                mPriceType = value;
                if (DoUpdate)
                {
                    mMA = null;
                    RecomputeStudy();
                }
            }
        }

        [PropertyConfig("Periods", "The number of periods to use in computing the moving average.", MinValue = 1d, MaxValue = 10000d)]
        [DefaultValue(10)]
        public Int32 Periods
        {
            get { return mPeriods; }
            set
            {
                // A different window length invalidates every computed value, so the computation
                // is dropped and recomputed.
                Boolean DoUpdate = (mPeriods != value);
                mPeriods = value;
                if (DoUpdate)
                {
                    mMA = null;
                    RecomputeStudy();
                }
                // Runs even when the value did not change, because the period count is part of
                // StudyName, for example label LSMA with 20 periods gives LSMA(20).
                OnConfigChanged();
            }
        }

        [PropertyConfig("Offset", "The number bars to offset the study by (positve value shifts the moving average to the right, negative value shifts it to the left).", MinValue = -10000d, MaxValue = 10000d)]
        [DefaultValue(0)]
        public Int32 Offset
        {
            get { return mOffset; }
            // No recompute happens here; the shift takes effect when DrawChartPlot passes mOffset
            // to DrawLinePlot.
            set { mOffset = value; }
        }

        [PropertyConfig("Line Color", "The color to the lines of this study.")]
        [DefaultValue(typeof(Color), "LawnGreen")]
        public Color LineColor
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }

        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0d, MaxValue = 7d)]
        [DefaultValue(1)]
        public Int32 LineThickness
        {
            get { return mLineThickness; }
            set { mLineThickness = value; }
        }
        #endregion

        #region IStudy Methods/Properties
        public override String Id { get { return UniqueId.ToString(); } }
        /// <summary>
        /// Label followed by the period count in parentheses, e.g. "LSMA(10)" with the defaults.
        /// </summary>
        public override String StudyName { get { return String.Format("{0}({1})", this.Label, mPeriods); } }

        protected override Summary GetSummary(DateTime time)
        {
            // Summary.Empty hides the summary entirely; with no computed data only the study name
            // and color are shown.
            if (!DisplaySummary) return Summary.Empty;

            if (mData.Count == 0) return new Summary(SummaryIcon.Line, this.StudyName, this.LineColor);

            MAValue value = null;
            // DateTime.MaxValue requests the most recent value; any other time takes the item
            // nearest to it.
            if (time != DateTime.MaxValue)
            {
                value = mMA.Data.GetNearestItem(time) as MAValue;
            }
            else
            {
                value = mMA.Data.GetLastItem() as MAValue;
            }

            if (DisplayMASummary)
            {
                // With DisplayMASummary on, the formatted MA is appended after two spaces, e.g.
                // "LSMA(10)  " followed by the price.
                String sAdxr = GetFormattedPrice(value.MA);
                return new Summary(SummaryIcon.Line, String.Format("{0}  {1}", this.StudyName, sAdxr), this.LineColor);
            }
            else return new Summary(SummaryIcon.Line, String.Format("{0}", this.StudyName), this.LineColor);
        }
        public override StudyPosition DefaultPosition { get { return StudyPosition.Overlay; } }
        public override IValueScale CreateValueScale()
        {
            // As an overlay the study draws against the price panel's scale, so it never creates
            // its own.
            throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
        }

        public override Range<Double> GetScaleValueRange(TimeRange range)
        {
            // An empty range means this study adds nothing to the value scale's extent.
            return Range<Double>.Empty;
        }
        public override TimeRange GetTimeRange()
        {
            // The time span comes from the output series, not from the computation object.
            return mData.SeriesTimeRange;
        }

        /// <summary>
        /// Reports the period count as the number of earlier bars the study needs, e.g. 10 with the
        /// defaults.
        /// </summary>
        public override Int32 PreceedingIntervals { get { return Periods; } }

        protected override void OnUpdateStudy()
        {
            // The first update after construction or after mMA was cleared builds the computation
            // and runs it over all bars; later updates only call Update.
            if (mMA == null)
            {
                BarDataProvider provider = this.BarDataProvider;
                mMA = new BarMovingAverage(provider, mMAType, mPriceType, mPeriods, mData);
                mMA.ReCompute();
            }
            else mMA.Update();
        }
        protected override void OnRecomputeStudy()
        {
            // Always builds a new computation with the current settings, even if one already
            // exists, then computes it in full.
            BarDataProvider provider = this.BarDataProvider;
            mMA = new BarMovingAverage(provider, mMAType, mPriceType, mPeriods, mData);
            mMA.ReCompute();
        }
        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }
        protected override void OnResetStudy()
        {
            // The output series is cleared and the moving-average object is dropped, so the next
            // update rebuilds and fully computes it.
            mData.Clear();
            mMA = null;
        }
        #endregion

        #region IPropertyFilter Methods/Properties
        public String ObjectName { get { return StudyName; } }
        public String ObjectId { get { return Id; } }
        public String Category { get { return this.Panel.Category; } }
        public IConfigCategory ConfigCategory
        {
            get { return new SimpleConfigCategory(this.UniqueId, this.StudyName); }
        }
        public Boolean FilterProperty(String propertyname)
        {
            // Returning true filters the property out: LineColor is filtered unless the mode is
            // SingleColor, and the rising/falling colors unless it is TwoColor. All other names
            // defer to the base check.
            if (propertyname == "LineColor")
            {
                return (this.LineColorMode != LineColorMode.SingleColor);
            }
            else if (propertyname == "RisingLineColor" || propertyname == "FallingLineColor")
            {
                return (this.LineColorMode != LineColorMode.TwoColor);
            }
            else return IsPropertyFiltered(propertyname);
        }
        public Boolean IsEnabled(string propertyname)
        {
            // DisplayMASummary is only editable while DisplaySummary is on, matching GetSummary,
            // which ignores it once summaries are off.
            if (propertyname == "DisplayMASummary")
            {
                return DisplaySummary;
            }
            else return IsPropertyEnabled(propertyname);
        }
        #endregion

        #region Drawing Methods
        private void DrawChartPlot(PaintArgs p)
        {
            // A buffered paint redraws the plot, so hit-test data from the previous pass is
            // cleared first.
            if (p.IsBuffered) ClearHitCache();

            // Nothing is drawn without a visible range or computed values, which also covers the
            // time before the first update.
            if (p.PlotRange.IsEmpty || mMA == null || mMA.Data.Count == 0)
                return;

            // Graphics state is saved and restored in finally, so changes made while drawing do
            // not leak to later painters even when drawing throws.
            Drawing2D.GraphicsState gs = p.Graphics.Save();
            try
            {
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    if (this.LineColorMode == LineColorMode.SingleColor)
                    {
                        // The pen is added to p.GC rather than disposed here. Width comes from
                        // LineThickness, configurable from 0 to 7.
                        Pen SinglePen = new Pen(this.LineColor, (Single)this.LineThickness);
                        SinglePen.EndCap = Drawing2D.LineCap.Round;
                        p.GC.Add(SinglePen);
                        this.DrawLinePlot(p, SinglePen, mMA.Data, mMA.DataDefinition["MA"], mOffset);
                    }
                    else
                    {
                        Pen RisingPen = new Pen(this.RisingLineColor, (Single)this.LineThickness);
                        RisingPen.EndCap = Drawing2D.LineCap.Round;
                        p.GC.Add(RisingPen);
                        Pen FallingPen = new Pen(this.FallingLineColor, (Single)this.LineThickness);
                        FallingPen.EndCap = Drawing2D.LineCap.Round;
                        p.GC.Add(FallingPen);
                        // The two-pen overload receives both pens, the MA column and the same
                        // offset as the single-color path.
                        this.DrawLinePlot(p, RisingPen, FallingPen, mMA.Data, mMA.DataDefinition["MA"], mOffset);
                    }
                }
            }
            catch (Exception ex) { Tracing.ErrorTrace("LSMA.DrawChartPlot(), Exception during rendering: {0}", ex.ToString()); }
            finally { p.Graphics.Restore(gs); }
        }
        #endregion

        #region IDataProvider
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        /// <summary>
        /// Returns the static BarMovingAverage.DataDef, the same definition object for every
        /// instance.
        /// </summary>
        public DataDefinition DataDefinition { get { return BarMovingAverage.DataDef; } }
        public IDataSource Data { get { return mData; } }
        #endregion
    }
}
