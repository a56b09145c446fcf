/*
 * Draws a moving average over another study's values on the same chart. The parent study is the
 * data source: its primary field goes into a MovingAverage computation, which is also handed this
 * study's own DataSeries. The result is drawn as a line in one colour or in rising and falling
 * colours. Setters that change the calculation drop the computation and recompute it.
 * OnUpdateStudy rebuilds the computation when it has been dropped and otherwise updates it in
 * place. Changes to the series are passed on to this study's own DataSourceUpdated subscribers, so
 * the result can in turn feed other consumers as an IDataProvider.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.ComponentModel;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Flagged as a piggyback study, so it is built on top of an existing study rather than
    /// directly on market data; the constructor requires that parent study.
    /// </summary>
    [Study("PiggybackMA", "Moving Average", StudyType.Indicator, StudyCategory.Other,
        Description = "Adds a moving average to supporting indicator studies.",
        Enabled = true, IsPiggybackStudy = true)]
    [Configurable("Piggyback Moving Average", "Displays a moving average over an indicator study.")]
    class PiggybackMovingAverageStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        /// <summary>
        /// Read and compared only by the MAValue property; a change clears mMA and recomputes, but
        /// the computation is built from the provider's primary field, not from this value.
        /// </summary>
        private string mMAValue = string.Empty;
        private MAType mMAType = MAType.SMA;
        private int mPeriods = 10;
        /// <summary>
        /// The two smoothing-constant periods are passed to the computation only when the type is
        /// Adaptive.
        /// </summary>
        private int mFastSCPeriods = 2;
        private int mSlowSCPeriods = 30;
        /// <summary>
        /// Applied when drawing only; it is passed to DrawLinePlot and never causes a recompute.
        /// </summary>
        private int mOffset = 0;
        private Color mLineColor = Color.SlateBlue;
        private int mLineThickness = 1;
        /// <summary>
        /// A null value means the computation must be rebuilt; the calculation setters set it to
        /// null, and OnUpdateStudy checks for null.
        /// </summary>
        private Studies.Computations.MovingAverage mMA = null;
        /// <summary>
        /// This series is passed into every MovingAverage instance, exposed through Data, and its
        /// time range is this study's time range.
        /// </summary>
        private DataSeries mData = new DataSeries();
        private Study mParentStudy = null;
        /// <summary>
        /// The parent study cast to IDataProvider; each computation is built from it and its
        /// DataDefinition.PrimaryField.
        /// </summary>
        private IDataProvider mDataProvider;

        /// <summary>
        /// Picks which pens DrawChartPlot creates and which colour properties FilterProperty hides.
        /// </summary>
        [PropertyConfig("Color Mode", "How to apply color to the line plot.")]
        [DefaultValue(LineColorMode.SingleColor)]
        public LineColorMode LineColorMode { get; set; } = LineColorMode.SingleColor;

        [PropertyConfig("Rising Color", "Line color when the line is rising.")]
        [DefaultValue(typeof(Color), "SlateBlue")]
        public Color RisingLineColor { get; set; } = Color.SlateBlue;

        [PropertyConfig("Falling Color", "Line color when the line is falling.")]
        [DefaultValue(typeof(Color), "Red")]
        public Color FallingLineColor { get; set; } = Color.Red;

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup="Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display MA Value", "Display the moving average value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayMASummary { get; set; } = true;

        /// <summary>
        /// Copies the parent's panel, bar interval and market, so the overlay shares the parent's
        /// chart context, with empty strings for the two remaining base arguments.
        /// </summary>
        public PiggybackMovingAverageStudy(Study parentstudy) :
            base(parentstudy.Panel, parentstudy.BarInterval, parentstudy.Market, string.Empty, string.Empty)
        {
            mParentStudy = parentstudy;
            mDataProvider = parentstudy as IDataProvider;

            // Passes this series' own update events on through OnDataSourceUpdated.
            mData.DataSourceUpdated += (object sender, DataSeriesUpdatedEventArgs e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// A Recompute update first recomputes this study, then the event goes to subscribers; an
        /// exception from a subscriber is traced instead of being thrown back to the series that
        /// raised the event.
        /// </summary>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (e.UpdateType == DataSeriesUpdateType.Recompute)
            {
                RecomputeStudy();
            }

            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("PiggybackMovingAverageStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        #region Study Overrides

        [PropertyConfig("Custom Label", "Custom label for this study.")]
        public string Label
        {
            // A custom label takes priority; otherwise the type gives an abbreviation, and types
            // without a case use their enum name, e.g. Adaptive gives "Adaptive".
            get
            {
                if (!string.IsNullOrEmpty(CustomLabel)) return CustomLabel;

                switch (mMAType)
                {
                    case MAType.SMA:
                        return "SMA";
                    case MAType.EMA:
                        return "EMA";
                    case MAType.WilderMA:
                        return "WSMA";
                    default:
                        return mMAType.ToString();
                }
            }
            set
            {
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("Moving Average Value", "The data point of the parent study that is used to compute the moving average.")]
        [UserLevel(ConfigUserLevel.Advanced)]
        [DefaultValue("")]
        public string MAValue
        {
            get { return mMAValue; }
            // Recomputes only on a real change; unlike the other calculation setters it does not
            // call OnConfigChanged.
            set
            {
                bool recompute = (mMAValue != value);
                mMAValue = value;

                if (recompute)
                {
                    mMA = null;
                    RecomputeStudy();
                }
            }
        }

        [PropertyConfig("Moving Average Type", "The computation method used to compute the moving average.")]
        [DefaultValue(MAType.SMA)]
        public MAType MovingAverageType
        {
            get { return mMAType; }
            // The default label comes from the type, so besides dropping the computation this also
            // raises OnConfigChanged.
            set
            {
                bool recompute = (mMAType != value);
                mMAType = value;

                if (recompute)
                {
                    mMA = null;
                    OnConfigChanged();
                    RecomputeStudy();
                }
            }
        }

        [PropertyConfig("Periods", "The number of periods to use in computing the moving average.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(10)]
        public int Periods
        {
            get { return mPeriods; }
            // The computation is rebuilt only when the value changes, but OnConfigChanged fires on
            // every assignment because StudyName includes the period count.
            set
            {
                bool recompute = (mPeriods != value);
                mPeriods = value;
                if (recompute)
                {
                    mMA = null;
                    RecomputeStudy();
                }
                OnConfigChanged();
            }
        }

        [PropertyConfig("Fast SC Periods", "Fast smoothing constant periods.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(2)]
        public int FastSCPeriods
        {
            get { return mFastSCPeriods; }
            set
            {
                bool recompute = (mFastSCPeriods != value);
                mFastSCPeriods = value;
                if (recompute)
                {
                    mMA = null;
                    RecomputeStudy();
                }
                OnConfigChanged();
            }
        }

        [PropertyConfig("Slow SC Periods", "Slow smoothing constant periods.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(30)]
        public int SlowSCPeriods
        {
            get { return mSlowSCPeriods; }
            set
            {
                bool recompute = (mSlowSCPeriods != value);
                mSlowSCPeriods = value;
                if (recompute)
                {
                    mMA = null;
                    RecomputeStudy();
                }
                OnConfigChanged();
            }
        }

        /// <summary>
        /// Offset, LineColor and LineThickness are read at paint time, so setting them starts no
        /// recompute and raises no config change.
        /// </summary>
        [PropertyConfig("Offset", "The number bars to offset the study by (positve value shifts the moving average to the right, negative value shifts it to the left).", MinValue = -10000, MaxValue = 10000)]
        [DefaultValue(0)]
        public int Offset
        {
            get { return mOffset; }
            set
            {
                mOffset = value;
            }
        }

        [PropertyConfig("Line Color", "The color to the lines of this study.")]
        [DefaultValue(typeof(Color), "SlateBlue")]
        public Color LineColor
        {
            get { return mLineColor; }
            set
            {
                mLineColor = value;
            }
        }

        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7)]
        [DefaultValue(1)]
        public int LineThickness
        {
            get { return mLineThickness; }
            set
            {
                mLineThickness = value;
            }
        }

        public override string Id
        {
            get	{ return UniqueId.ToString(); }
        }

        public override string StudyName
        {
            // With the default settings this gives "SMA(10)".
            get { return string.Format("{0}({1})", Label, mPeriods); }
        }

        /// <summary>
        /// Three levels: nothing when summaries are off; only the name when there are no results or
        /// the value display is off; otherwise the name, two spaces and the formatted value at the
        /// given time.
        /// </summary>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty;

            if (mMA == null || mMA.Data.Count == 0 || !DisplayMASummary)
                return new Summary(SummaryIcon.Line, StudyName, LineColor);

            Studies.Computations.MovingAverage.MAValue si = null;

            // DateTime.MaxValue is taken to mean "latest", so the last item is used instead of a
            // nearest-time lookup.
            if (time != DateTime.MaxValue)
            {
                si = (mMA.Data.GetNearestItem(time)
                      as Studies.Computations.MovingAverage.MAValue);
            }
            else
            {
                si = (mMA.Data.GetLastItem()
                      as Studies.Computations.MovingAverage.MAValue);
            }

            string myvalue = GetFormattedPrice(si.Value);

            return new Summary(SummaryIcon.Line, string.Format("{0}  {1}", StudyName, myvalue), LineColor);
        }

        /// <summary>
        /// Drawn as an overlay on the parent.
        /// </summary>
        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Overlay; }
        }

        /// <summary>
        /// Returns no value scale of its own and an empty value range.
        /// </summary>
        public override IValueScale CreateValueScale()
        {
            return null;
        }

        public override DALLEDEX.T4Grid.Types.Range<double> GetScaleValueRange(TimeRange range)
        {
            return DALLEDEX.T4Grid.Types.Range<double>.Empty;
        }

        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        public override int PreceedingIntervals
        {
            get { return 0; }
        }

        /// <summary>
        /// The first update, or one after a setter dropped mMA, builds a new computation and fully
        /// recomputes it; later updates call Update on the existing instance.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            if (mMA == null)
            {
                mMA = new Studies.Computations.MovingAverage(mDataProvider, mDataProvider.DataDefinition.PrimaryField, mMAType, mPeriods, mData);

                // Adaptive settings must be set before ReCompute so that the first pass uses them.
                if (mMAType == MAType.Adaptive)
                {
                    mMA.SetExConfig("FastSCPeriods", mFastSCPeriods);
                    mMA.SetExConfig("SlowSCPeriods", mSlowSCPeriods);
                }

                mMA.ReCompute();
            }
            else
            {
                mMA.Update();
            }
        }

        /// <summary>
        /// Unlike OnUpdateStudy, this always builds a new computation, so the current type, periods
        /// and adaptive constants take effect even when mMA was not cleared.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            mMA = new Studies.Computations.MovingAverage(mDataProvider, mDataProvider.DataDefinition.PrimaryField, mMAType, mPeriods, mData);

            if (mMAType == MAType.Adaptive)
            {
                mMA.SetExConfig("FastSCPeriods", mFastSCPeriods);
                mMA.SetExConfig("SlowSCPeriods", mSlowSCPeriods);
            }

            mMA.ReCompute();
        }

        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        /// <summary>
        /// Only the series is cleared; mMA is kept, so the next update calls Update on the existing
        /// computation instead of rebuilding it.
        /// </summary>
        protected override void OnResetStudy()
        {
            mData.Clear();
        }

        #endregion

        #region IConfigurable Members

        /// <summary>
        /// The IConfigurable identity reuses the study name and id, and the category comes from the
        /// panel.
        /// </summary>
        public string ObjectName
        {
            get { return StudyName; }
        }

        public string ObjectId
        {
            get { return Id; }
        }

        public string Category
        {
            get { return Panel.Category; }
        }

        public IConfigCategory ConfigCategory
        {
            get { return Panel.ConfigCategory; }
        }

        /// <summary>
        /// Returns true for properties that should be filtered from the configuration view. MAValue
        /// is always filtered, and the adaptive periods are filtered unless the type is Adaptive.
        /// LineColor is filtered unless the mode is SingleColor; the rising and falling colours are
        /// filtered unless it is TwoColor. Any other property falls through to the base rule.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            if (propertyname == "MAValue") return true;

            if ((propertyname == "FastSCPeriods" || propertyname == "SlowSCPeriods") && MovingAverageType != MAType.Adaptive)
                return true;

            if (propertyname == "LineColor")
                return LineColorMode != LineColorMode.SingleColor;

            if (propertyname == "RisingLineColor" || propertyname == "FallingLineColor")
                return LineColorMode != LineColorMode.TwoColor;

            return IsPropertyFiltered(propertyname);
        }        

        /// <summary>
        /// The MA value option can be edited only while summaries are shown at all.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            if (propertyname == "DisplayMASummary")
                return DisplaySummary;

            return IsPropertyEnabled(propertyname);
        }

        #endregion

        /// <summary>
        /// The hit cache is cleared on buffered paints before the early return, so an empty plot
        /// leaves no old hit areas behind.
        /// </summary>
        private void DrawChartPlot(PaintArgs p)
        {
            if (p.IsBuffered)
                ClearHitCache();

            if (p.PlotRange.IsEmpty || mMA == null || mMA.Data.Count == 0)
                return;

            // The graphics state is saved and then restored in finally, so any state DrawLinePlot
            // changes is undone even when drawing throws.
            GraphicsState gs = p.Graphics.Save();
            try
            {
                using (new DisposableCollection())
                {
                    // SingleColor draws with one pen. Any other mode draws with a rising pen and a
                    // falling pen, which DrawLinePlot chooses between.
                    if (LineColorMode == LineColorMode.SingleColor)
                    {
                        Pen linePen = new Pen(LineColor, LineThickness);
                        linePen.EndCap = System.Drawing.Drawing2D.LineCap.Round;
                        // Pens are added to p.GC instead of being disposed here.
                        p.GC.Add(linePen);

                        // Plots the "MA" field of the computation's data, shifted by mOffset bars.
                        this.DrawLinePlot(p, linePen, mMA.Data, mMA.DataDefinition["MA"], mOffset);
                    }
                    else
                    {
                        Pen linePenRising = new Pen(RisingLineColor, LineThickness);
                        linePenRising.EndCap = System.Drawing.Drawing2D.LineCap.Round;
                        p.GC.Add(linePenRising);

                        Pen linePenFalling = new Pen(FallingLineColor, LineThickness);
                        linePenFalling.EndCap = System.Drawing.Drawing2D.LineCap.Round;
                        p.GC.Add(linePenFalling);

                        this.DrawLinePlot(p, linePenRising, linePenFalling, mMA.Data, mMA.DataDefinition["MA"], mOffset);
                    }
                }
            }
            catch (Exception ex)
            {
                // A drawing failure is traced and not rethrown, so one failed overlay does not
                // stop the rest of the paint.
                Tracing.ErrorTrace("PiggybackMovingAverageStudy.DrawChartPlot(), Render failed. {0}", ex);
            }
            finally
            {
                p.Graphics.Restore(gs);
            }
        }

        #region IDataProvider Members

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        public DataDefinition DataDefinition
        {
            // Consumers see the MovingAverage output definition, not the parent's definition.
            get { return Studies.Computations.MovingAverage.DataDef; }
        }

        public IDataSource Data
        {
            get { return mData; }
        }

        #endregion
    }
}
