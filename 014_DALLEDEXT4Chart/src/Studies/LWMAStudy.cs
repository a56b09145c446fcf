/*
 * Draws a moving average of bar prices as a line over the price chart, defaulting to the LWMA
 * computation type. The study owns one DataSeries for its lifetime and a BarMovingAverage that
 * writes into it from the bar data provider. OnUpdateStudy creates and fully computes that object
 * when it is missing and otherwise calls its Update. Recompute requests and changes to type, price
 * basis or period count replace it. Paint draws the MA column in one color or with rising and
 * falling colors, shifted by Offset bars. Series updates are forwarded through this study's
 * DataSourceUpdated event for IDataProvider consumers.
 */
using System;
using System.ComponentModel;
using System.Drawing;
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
    /// Registers the study as an overlay under the LWMA key, also supported on Renko and
    /// point-and-figure charts.
    /// </summary>
    [Study("LWMA", "Linear Weighted Moving Average (LWMA)", StudyType.Overlay, StudyCategory.Overlay,
        Description = "Plot of a moving average price of a future over a specified numbers of periods.",
        Enabled = true)]
    [Configurable("Linear Weighted Moving Average", "Displays a linear weighted moving average overlayed over the price bars.",
        UserDefaults = true)]
    [ChartTypeSupported(ChartType.Renko, true)]
    [ChartTypeSupported(ChartType.PointAndFigure, true)]
    internal class LWMAStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        /// <summary>
        /// Inputs for each BarMovingAverage constructed below; the matching setters clear mMA when
        /// any of them changes.
        /// </summary>
        MAType mMAType = MAType.LWMA;
        MAPriceType mPriceType = MAPriceType.Closing;
        Int32 mPeriods = 10;
        /// <summary>
        /// Offset, color and thickness only affect painting and are read fresh on every
        /// DrawChartPlot call.
        /// </summary>
        Int32 mOffset = 0;
        Color mLineColor = Color.OrangeRed;
        Int32 mLineThickness = 1;

        /// <summary>
        /// When null, the next OnUpdateStudy constructs and fully computes a new instance instead
        /// of calling Update.
        /// </summary>
        BarMovingAverage mMA = null;
        /// <summary>
        /// A single series instance is passed to every BarMovingAverage, so Data keeps returning
        /// the same object after rebuilds.
        /// </summary>
        DataSeries mData = new DataSeries();

        #region Configuration Properties
        /// <summary>
        /// SingleColor draws with LineColor; any other mode draws with RisingLineColor and
        /// FallingLineColor.
        /// </summary>
        [PropertyConfig("Color Mode", "How to apply color to the line plot.")]
        [DefaultValue(LineColorMode.SingleColor)]
        public LineColorMode LineColorMode { get; set; } = LineColorMode.SingleColor;

        [PropertyConfig("Rising Color", "Line color when the line is rising.")]
        [DefaultValue(typeof(Color), "OrangeRed")]
        public Color RisingLineColor { get; set; } = Color.OrangeRed;

        [PropertyConfig("Falling Color", "Line color when the line is falling.")]
        [DefaultValue(typeof(Color), "Orange")]
        public Color FallingLineColor { get; set; } = Color.Orange;

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public Boolean DisplaySummary { get; set; } = true;

        [PropertyConfig("Display MA Value", "Display the moving average value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public Boolean DisplayMASummary { get; set; } = true;

        public LWMAStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
        : base(chart, interval, market, restoreID, "LWMA")
        {
            // The study re-raises each series notification through its own DataSourceUpdated
            // event, naming itself as sender.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                // Exceptions from subscribers are traced and kept from reaching the series that
                // raised the update.
                try { DataSourceUpdated(this, e); }
                catch (Exception ex) { Tracing.ErrorTrace("LWMAStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex); }
            }
        }

        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize { get => this.BarInterval; set => this.BarInterval = value; }
        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("LWMA")]
        [DefaultOverridable(false)]
        public String Label
        {
            get { return CustomLabel; }
            set
            {
                // An empty label becomes the default, while null passes through unchanged.
                // OnConfigChanged is raised because StudyName includes the label.
                if (value == String.Empty) value = "LWMA";
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("Moving Avg Type", "The type of moving average to compute.")]
        [UserLevel(ConfigUserLevel.NonUser)]
        [DefaultValue(MAType.LWMA)]
        public MAType MAComputationType
        {
            get { return mMAType; }
            set
            {
                // A value equal to the current one does nothing. A new type clears mMA so
                // OnUpdateStudy cannot Update a computation configured with the previous type.
                Boolean DoUpdate = (mMAType != value);
                mMAType = value;
                if (DoUpdate)
                {
                    mMA = null;
                    RecomputeStudy();
                }
            }
        }

        [PropertyConfig("Price Type", "The price to use in computing the moving average [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].")]
        [DefaultValue(MAPriceType.Closing)]
        public MAPriceType PriceType
        {
            get { return mPriceType; }
            set
            {
                // Changing the price basis invalidates all values, so the computation is dropped
                // and recomputed; equal values are ignored.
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
                // A new window length needs a full recompute, done only when the value actually
                // differs.
                Boolean DoUpdate = (mPeriods != value);
                mPeriods = value;
                if (DoUpdate)
                {
                    mMA = null;
                    RecomputeStudy();
                }
                // Called unconditionally, since StudyName embeds the period count, e.g. label LWMA
                // with 14 periods reads LWMA(14).
                OnConfigChanged();
            }
        }

        [PropertyConfig("Offset", "The number bars to offset the study by (positve value shifts the moving average to the right, negative value shifts it to the left).", MinValue = -10000d, MaxValue = 10000d)]
        [DefaultValue(0)]
        public Int32 Offset
        {
            get { return mOffset; }
            // Stored only; the shift is applied when DrawChartPlot hands mOffset to DrawLinePlot.
            set { mOffset = value; }
        }

        [PropertyConfig("Line Color", "The color to the lines of this study.")]
        [DefaultValue(typeof(Color), "OrangeRed")]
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
        /// Combines label and period count, giving "LWMA(10)" with the defaults.
        /// </summary>
        public override String StudyName { get { return String.Format("{0}({1})", this.Label, mPeriods); } }
        protected override Summary GetSummary(DateTime time)
        {
            // With summaries off the empty summary is returned; with no data yet only name and
            // color appear.
            if (!DisplaySummary) return Summary.Empty;

            if (mData.Count == 0) return new Summary(SummaryIcon.Line, this.StudyName, this.LineColor);

            MAValue value = null;
            // DateTime.MaxValue selects the last value; other times select the nearest item.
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
                // Appends the formatted MA after two spaces when DisplayMASummary is set,
                // otherwise shows the name alone.
                String sAdxr = GetFormattedPrice(value.MA);
                return new Summary(SummaryIcon.Line, String.Format("{0}  {1}", this.StudyName, sAdxr), this.LineColor);
            }
            else return new Summary(SummaryIcon.Line, String.Format("{0}", this.StudyName), this.LineColor);
        }
        public override StudyPosition DefaultPosition { get { return StudyPosition.Overlay; } }
        public override IValueScale CreateValueScale()
        {
            // Overlay studies share the price panel's scale, so creating one here always throws.
            throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
        }
        public override Range<Double> GetScaleValueRange(TimeRange range)
        {
            // The empty range keeps this study from widening the value scale.
            return Range<Double>.Empty;
        }
        public override TimeRange GetTimeRange()
        {
            // Taken from the output series rather than from mMA.
            return mData.SeriesTimeRange;
        }

        /// <summary>
        /// The period count is reported as the number of preceding bars needed, 10 by default.
        /// </summary>
        public override Int32 PreceedingIntervals { get { return Periods; } }

        protected override void OnUpdateStudy()
        {
            // No computation yet means a full build over all bars; otherwise only new data is
            // processed through Update.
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
            // Replaces any existing computation with one using the current settings and computes
            // it in full.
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
            // Clears the output series but keeps mMA, so the next OnUpdateStudy calls Update on
            // the existing computation rather than rebuilding it.
            mData.Clear();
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
            // True hides the property: LineColor outside SingleColor mode, the rising/falling
            // colors outside TwoColor mode; other names use the base filter.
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
            // DisplayMASummary is enabled only while DisplaySummary is true, since GetSummary
            // ignores it otherwise.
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
            // Hit-test entries are cleared before a buffered redraw so stale ones are not kept.
            if (p.IsBuffered) ClearHitCache();

            // Returns early when there is nothing visible or no computed values, including before
            // the first update.
            if (p.PlotRange.IsEmpty || mMA == null || mMA.Data.Count == 0)
                return;

            // The saved Graphics state is restored in finally, so drawing changes are undone even
            // after an exception.
            Drawing2D.GraphicsState gs = p.Graphics.Save();
            try
            {
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    if (this.LineColorMode == LineColorMode.SingleColor)
                    {
                        // The pen is registered with p.GC instead of being disposed here; its
                        // width is LineThickness, limited to 0 through 7.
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
                        // Passes both pens to the two-color overload with the MA column and the
                        // configured offset.
                        this.DrawLinePlot(p, RisingPen, FallingPen, mMA.Data, mMA.DataDefinition["MA"], mOffset);
                    }
                }
            }
            catch (Exception ex) { Tracing.ErrorTrace("LWMAStudy.DrawChartPlot(), Exception during rendering: {0}", ex.ToString()); }
            finally { p.Graphics.Restore(gs); }
        }
        #endregion

        #region IDataProvider
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        /// <summary>
        /// Returns the static BarMovingAverage.DataDef, identical for every instance.
        /// </summary>
        public DataDefinition DataDefinition { get { return BarMovingAverage.DataDef; } }
        public IDataSource Data { get { return mData; } }
        #endregion
    }
}
