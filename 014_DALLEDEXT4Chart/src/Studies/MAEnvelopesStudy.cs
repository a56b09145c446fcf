/*
 * Draws a moving-average envelope overlay: a moving average computed from the chart's bars, plus
 * an upper and a lower band set off from it either by a percentage or by a fixed number of price
 * ticks. Settings that change the average itself drop the cached BarMovingAverage and recompute
 * it, while band, rounding, offset and style settings are read afresh on each paint and summary.
 * OnUpdateStudy builds the average lazily or updates it incrementally, and OnRecomputeStudy always
 * rebuilds it. For drawing and the summary, the average is optionally wrapped for tick rounding
 * and then wrapped again to produce the band values. Updates on the shared mData series are
 * re-raised to this study's own DataSourceUpdated subscribers.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.DataProvider.Specialized;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Studies.Computations;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// MA Envelopes indicator.
    /// </summary>
    [Study("ENV", "Moving Average Envelopes", StudyType.Overlay, StudyCategory.Overlay, Description = "A chart overlay consisting of a channel formed from moving averages.", Enabled = true)]
    [Configurable("Moving Average Envelopes", "Displays moving avergage envelopes that deviate from the moving average line by a specified amount.", UserDefaults = true)]
    [ChartTypeSupported(ChartType.Renko, true)]
    [ChartTypeSupported(ChartType.PointAndFigure, true)]
    internal class MAEnvelopesStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        //
        // Enumerations
        //
        #region Enumerations
        public enum BandMethod
        {
            /// <summary>
            /// The Description text is what the configuration UI can show for each choice; the
            /// member names are matched in FilterProperty and when building bands.
            /// </summary>
            [Description("Percent Difference")]
            PercentDiff,
            [Description("Fixed Price Increments")]
            FixPriceIncrements
        }
        #endregion

        //
        // Configuration Items
        //
        #region Configuration Items

        private MAType mMAType = MAType.SMA;
        /// <summary>
        /// These fields hold the persisted configuration; the public properties below are the only
        /// writers, and several of their setters decide whether a full recompute is needed.
        /// </summary>
        private MAPriceType mPriceType = MAPriceType.Closing;
        private int mPeriods = 20;
        private int mFastSCPeriods = 2;
        private int mSlowSCPeriods = 30;
        private BandMethod mBandMethod = BandMethod.PercentDiff;
        /// <summary>
        /// Interpreted as a percentage, not a fraction: 0.5 means half a percent and is divided by
        /// 100 before being passed to the band wrapper.
        /// </summary>
        private double mPctDiff = 0.5;
        /// <summary>
        /// Counted in ticks of the market's MinPriceIncrement, e.g. 5 increments at a 0.25
        /// increment gives a band width of 1.25 in price.
        /// </summary>
        private int mFixedIncrements = 5;
        private bool mRoundToNearestPriceIncrement = false;
        /// <summary>
        /// Bar shift passed to every DrawLinePlot call, so the average and both bands move
        /// together.
        /// </summary>
        private int mOffset = 0;
        private Color mLineColor = Color.Purple;
        private int mLineThickness = 1;
        private bool mDisplayMovingAverage = false;

        /// <summary>
        /// When false, GetSummary returns Summary.Empty and the envelope-values option is disabled
        /// via IsEnabled.
        /// </summary>
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;
        [PropertyConfig("Display Envelope Values", "Display the envelope values.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayEnvelopeSummary { get; set; } = true;
        #endregion



        /// <summary>
        /// Constructor
        /// </summary>
        public MAEnvelopesStudy(ChartPanel panel, BarInterval interval, IMarket market, string restoreID)
            : base(panel, interval, market, restoreID, "ENV")
        {
            // mData is a field initializer, which C# runs before the base constructor, so it is
            // already non-null when subscribed here.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public MAEnvelopesStudy(BarDataSeries series)
            : base(series)
        {
            // Same forwarding as the other constructor, so updates are relayed whichever way the
            // study is created.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Relays mData updates to this study's subscribers, so consumers of the IDataProvider side
        /// see the same notifications as the underlying series.
        /// </summary>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    // A handler's exception is traced and swallowed so it does not propagate back
                    // into the series update that raised the event.
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("MAEnvelopesStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        #region Configurable
        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize
        {
            // Passes straight through to the base BarInterval; no recompute is triggered here.
            get { return BarInterval; }
            set
            {
                BarInterval = value;
            }
        }

        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("ENV")]
        [DefaultOverridable(false)]
        public string Label
        {
            get { return CustomLabel; }
            set
            {
                // An empty label falls back to the study code "ENV", so StudyName never starts
                // with a blank label.
                if (value == string.Empty)
                {
                    value = "ENV";
                }
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("Moving Avg Type", "The type of moving average to compute.")]
        [DefaultValue(MAType.SMA)]
        public MAType MAComputationType
        {
            get { return mMAType; }
            set
            {
                // Only a real change discards mMA; setting the same value leaves the cached
                // average untouched.
                bool changed = (mMAType != value);
                mMAType = value;
                if (changed)
                {
                    // Nulling mMA before RecomputeStudy keeps the instance built with the old MA
                    // type from being reused.
                    mMA = null;
                    RecomputeStudy();
                }
            }
        }

        [PropertyConfig("Price Type", "The price to use in computing the exponential moving average [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].")]
        [DefaultValue(MAPriceType.Closing)]
        public MAPriceType PriceType
        {
            get { return mPriceType; }
            set
            {
                bool changed = (mPriceType != value);
                mPriceType = value;
                if (changed)
                {
                    // Changing the price input, e.g. closing to typical price, needs a fresh
                    // average built from the new series.
                    mMA = null;
                    RecomputeStudy();
                }
            }
        }

        [PropertyConfig("Periods", "The number of periods to use in computing the moving average.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(20)]
        public int Periods
        {
            get { return mPeriods; }
            set
            {
                bool changed = (mPeriods != value);
                // Unlike the MA type and price type setters, this one raises OnConfigChanged even
                // when the value is unchanged.
                mPeriods = value;
                if (changed)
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
                bool changed = (mFastSCPeriods != value);
                mFastSCPeriods = value;
                if (changed)
                {
                    // The fast and slow smoothing periods only reach the average through
                    // SetExConfig when it is rebuilt, so a change forces a rebuild.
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
                bool changed = (mSlowSCPeriods != value);
                mSlowSCPeriods = value;
                if (changed)
                {
                    mMA = null;
                    RecomputeStudy();
                }
                OnConfigChanged();
            }
        }

        [PropertyConfig("Band Type", "How to compute the bands.")]
        [DefaultValue(BandMethod.PercentDiff)]
        public BandMethod BandComputationMethod
        {
            get { return mBandMethod; }
            set
            {
                // Bands are rebuilt on each paint and summary, so a change here only needs a
                // config notification, not a recompute.
                if (mBandMethod != value)
                {
                    mBandMethod = value;
                    OnConfigChanged();
                }
            }
        }

        [PropertyConfig("Percent Difference", "The percent above and below the moving average that the envelopes are to be drawn.", MinValue = 0, MaxValue = 100, ValueIncrement = 0.05, DisplayDecimals = 2)]
        [DefaultValue(0.5)]
        public double PercentDifference
        {
            get { return mPctDiff; }
            set
            {
                // The MinValue 0 is allowed; at zero or below, no bands are drawn and the summary
                // shows only the name.
                if (mPctDiff != value)
                {
                    mPctDiff = value;
                    OnConfigChanged();
                }
            }
        }

        [PropertyConfig("Fixed Price Increments", "The number of fixed price increments to draw the bands above and below the moving average.", MinValue = 0, MaxValue = int.MaxValue)]
        [DefaultValue(5)]
        public int FixedPriceIncrements
        {
            get { return mFixedIncrements; }
            set
            {
                if (mFixedIncrements != value)
                {
                    mFixedIncrements = value;
                    OnConfigChanged();
                }
            }
        }

        [PropertyConfig("Round to Nearest Tick", "Rounds the computed average prices to the nearest whole tick.")]
        [DefaultValue(false)]
        public bool RoundToNearestPriceIncrement
        {
            get { return mRoundToNearestPriceIncrement; }
            // Read in DrawChartPlot and GetSummary, so the change shows on the next paint without
            // recomputing.
            set { mRoundToNearestPriceIncrement = value; }
        }

        [PropertyConfig("Offset", "The number bars to offset the study by (positve value shifts the moving average to the right, negative value shifts it to the left).", MinValue = -10000, MaxValue = 10000)]
        [DefaultValue(0)]
        public int Offset
        {
            get { return mOffset; }
            // Also read at paint time; no recompute is triggered by changing it.
            set { mOffset = value; }
        }

        [PropertyConfig("Line Color", "The color to the lines of this study.")]
        [DefaultValue(typeof(Color), "Purple")]
        public Color LineColor
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }

        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7)]
        [DefaultValue(1)]
        public int LineThickness
        {
            get { return mLineThickness; }
            // Used as the pen width for both the dashed average line and the band lines.
            set { mLineThickness = value; }
        }


        [PropertyConfig("Display Moving Average Line", "Whether to display or hide the moving average line.")]
        [DefaultValue(false)]
        public bool DisplayMovingAverage
        {
            get { return mDisplayMovingAverage; }
            // Controls only whether the dashed average line is drawn; the bands are drawn either
            // way.
            set { mDisplayMovingAverage = value; }
        }

        #endregion

        public override string Id
        {
            // The unique id doubles as ObjectId for the configuration interfaces.
            get { return UniqueId.ToString(); }
        }

        public override string StudyName
        {
            get
            {
                // The name carries the band setting, e.g. label ENV, 20 periods and 0.5 gives
                // "ENV(20, 0.50%)", and 5 fixed increments gives "ENV(20, 5.00 ticks)" because N2
                // formats the integer with two decimals.
                if (mBandMethod == BandMethod.PercentDiff)
                { return string.Format("{0}({1}, {2:N2}%)", Label, mPeriods, mPctDiff); }
                else if (mBandMethod == BandMethod.FixPriceIncrements)
                { return string.Format("{0}({1}, {2:N2} ticks)", Label, mPeriods, mFixedIncrements); }
                else { return Label; }
            }
        }


        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary) { return Summary.Empty; }

            // With no average data yet, or envelope values turned off, the summary is just the
            // study name with a line icon.
            if ((mMA == null) || (mMA.Data.Count == 0) || (!DisplayEnvelopeSummary))
            {
                return new Summary(SummaryIcon.Line, StudyName, LineColor);
            }

            IDataProvider MA = mMA;
            BandDataSourceWrapper Bands = null;

            // Rounding is applied to the average before the bands are built, so the bands are set
            // off from the rounded values.
            if (mRoundToNearestPriceIncrement)
            {
                MA = new RoundingDataSourceWrapper(mMA.Data, mMA.DataDefinition.PrimaryField, Convert.ToDouble(Market.MinPriceIncrement), true);
            }

            if (mBandMethod == BandMethod.PercentDiff)
            {
                // A zero percent width would put both bands on the average, so the summary falls
                // back to the plain name.
                if (mPctDiff > 0)
                {
                    Bands = new BandDataSourceWrapper(MA.Data, MA.DataDefinition.PrimaryField, MA.DataDefinition.PrimaryField, mPctDiff / 100, true);
                }
                else
                {
                    return new Summary(SummaryIcon.Line, StudyName, LineColor);
                }
            }
            else if (mBandMethod == BandMethod.FixPriceIncrements)
            {
                Bands = new BandDataSourceWrapper(MA.Data, MA.DataDefinition.PrimaryField, (mFixedIncrements * Convert.ToDouble(Market.MinPriceIncrement)), true);
            }

            var Band = (BandDataSourceWrapper.BandValue)null;
            // DateTime.MaxValue asks for the most recent values, so the last band item is used
            // instead of a nearest-time lookup.
            if (time != DateTime.MaxValue)
            {
                Band = Bands.Data.GetNearestItem(time) as BandDataSourceWrapper.BandValue;
            }
            else
            {
                Band = Bands.Data.GetLastItem() as BandDataSourceWrapper.BandValue;
            }
            // The lookup may find no band item, or one of another type, in which case the plain
            // name is returned below.
            if (Band != null)
            {
                string FormattedLowerBand = GetFormattedPrice(Band.BottomValue);
                string FormattedUpperBand = GetFormattedPrice(Band.TopValue);
                return new Summary(SummaryIcon.Line, string.Format("{0} {1} - {2}", StudyName, FormattedLowerBand, FormattedUpperBand), LineColor);
            }

            return new Summary(SummaryIcon.Line, StudyName, LineColor);
        }

        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Overlay; }
        }

        /// <summary>
        /// Overlays draw on the host panel's scale, so building their own scale is rejected
        /// outright.
        /// </summary>
        public override IValueScale CreateValueScale()
        {
            throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
        }

        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            // Returns a default-constructed range, so this overlay supplies no values of its own
            // for the scale.
            return new Range<double>();
        }

        public override TimeRange GetTimeRange()
        {
            // If the average has produced no data yet but there are more bars than the period
            // count, the bar series range is reported instead of an empty one.
            TimeRange Range = mData.SeriesTimeRange;
            if (Range.IsEmpty)
            {
                if (BarData.Count > mPeriods)
                {
                    return BarData.SeriesTimeRange;
                }
            }
            return Range;
        }

        /// <summary>
        /// Asks for as many earlier bars as the averaging period, so the first visible points can
        /// be computed.
        /// </summary>
        public override int PreceedingIntervals
        { get { return Periods; } }

        protected override void OnUpdateStudy()
        {
            // First update after construction, a settings change or RecomputeStudy builds the
            // average from scratch; later updates extend it incrementally.
            if (mMA == null)
            {
                BarDataProvider DataSource = BarDataProvider;

                // mData is passed to each BarMovingAverage built here, and it is the same series
                // this study exposes as DataSeries and Data.
                mMA = new BarMovingAverage(DataSource, mMAType, mPriceType, mPeriods, mData);

                // Only the adaptive type takes the fast and slow smoothing settings; other types
                // ignore them.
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

        protected override void OnRecomputeStudy()
        {
            // Always rebuilds, unlike OnUpdateStudy, so the current MA settings and bar source are
            // picked up even if mMA already exists.
            BarDataProvider DataSource = BarDataProvider;

            mMA = new BarMovingAverage(DataSource, mMAType, mPriceType, mPeriods, mData);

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

        protected override void OnResetStudy()
        {
            // The existing average is reset rather than dropped, so the next OnUpdateStudy calls
            // Update on it instead of rebuilding.
            if (mMA != null)
            {
                mMA.Reset();
            }
            mData.Clear();
        }

        #region IConfigurable Members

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
            get
            {
                return new SimpleConfigCategory(UniqueId, StudyName);
            }
        }

        #endregion

        #region IConfigurable2 Members

        /// <summary>
        /// Returns true for settings that do not apply right now: the width of the band method not
        /// in use, and the smoothing periods unless the type is adaptive. Other names defer to the
        /// base IsPropertyFiltered.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            if ((propertyname == "FixedPriceIncrements") && (mBandMethod != BandMethod.FixPriceIncrements))
            { return true; }
            else if ((propertyname == "PercentDifference") && (mBandMethod != BandMethod.PercentDiff))
            { return true; }
            else if (((propertyname == "FastSCPeriods") || (propertyname == "SlowSCPeriods")) && (mMAType != MAType.Adaptive))
            { return true; }
            else { return IsPropertyFiltered(propertyname); }
        }

        public bool IsEnabled(string propertyname)
        {
            // The envelope-values option only matters while summaries are shown, so its enabled
            // state follows DisplaySummary.
            if (propertyname == "DisplayEnvelopeSummary")
            {
                return DisplaySummary;
            }
            return IsPropertyEnabled(propertyname);
        }
        #endregion

        #region IDataProvider Members

        public DataSeries DataSeries
        {
            get { return mData; }
        }

        #endregion

        #region Internal Methods

        /// <summary>
        /// Draws the optional dashed average and the two band lines, building the same rounding and
        /// band wrappers that GetSummary uses.
        /// </summary>
        private void DrawChartPlot(PaintArgs p)
        {
            // A buffered paint redraws everything, so hit-test entries from the previous draw are
            // cleared first.
            if (p.IsBuffered)
            {
                this.ClearHitCache();
            }

            if (p.PlotRange.IsEmpty || (mMA == null) || (mMA.Data.Count == 0))
            {
                return;
            }

            // The graphics state is saved so the finally block can restore it even when drawing
            // throws.
            GraphicsState State = p.Graphics.Save();

            try
            {
                // Each pen created below is added to this collection and disposed when the block
                // ends.
                using (DisposableCollection pens = new DisposableCollection())
                {

                    IDataProvider MA = mMA;

                    if (mRoundToNearestPriceIncrement)
                    {
                        MA = new RoundingDataSourceWrapper(mMA.Data, mMA.DataDefinition.PrimaryField, Convert.ToDouble(Market.MinPriceIncrement), true);
                    }

                    if (mDisplayMovingAverage)
                    {
                        // The average is drawn dashed to set it apart from the solid band lines,
                        // which share the same color and thickness.
                        Pen MAPen = new Pen(mLineColor, mLineThickness);
                        MAPen.EndCap = LineCap.Round;
                        MAPen.DashStyle = DashStyle.Dash;
                        pens.Add(MAPen);

                        this.DrawLinePlot(p, MAPen, MA.Data, MA.DataDefinition.PrimaryField, mOffset);
                    }

                    Pen BandPen = new Pen(mLineColor, mLineThickness);
                    BandPen.EndCap = LineCap.Round;
                    pens.Add(BandPen);

                    if (mBandMethod == BandMethod.PercentDiff)
                    {
                        // A percent width of zero or less draws no bands; the average line, if
                        // enabled, is still drawn.
                        if (mPctDiff > 0)
                        {
                            BandDataSourceWrapper Bands = new BandDataSourceWrapper(MA.Data, MA.DataDefinition.PrimaryField, MA.DataDefinition.PrimaryField, mPctDiff / 100, true);
                            // The band wrapper exposes TOP and BOT fields, each drawn as its own
                            // line with the same offset as the average.
                            this.DrawLinePlot(p, BandPen, Bands, Bands.DataDefinition["TOP"], mOffset);
                            this.DrawLinePlot(p, BandPen, Bands, Bands.DataDefinition["BOT"], mOffset);
                        }
                    }
                    else if (mBandMethod == BandMethod.FixPriceIncrements)
                    {
                        // The band width in price is the tick count times MinPriceIncrement, e.g.
                        // 5 × 0.25 = 1.25 above and below.
                        BandDataSourceWrapper Bands = new BandDataSourceWrapper(MA.Data, MA.DataDefinition.PrimaryField, (mFixedIncrements * Convert.ToDouble(Market.MinPriceIncrement)), true);
                        this.DrawLinePlot(p, BandPen, Bands, Bands.DataDefinition["TOP"], mOffset);
                        this.DrawLinePlot(p, BandPen, Bands, Bands.DataDefinition["BOT"], mOffset);
                    }
                }
            }
            catch (System.Exception ex)
            {
                // A render failure is traced and drawing stops, rather than the exception reaching
                // the chart paint loop.
                Tracing.ErrorTrace("MAEnvelopesStudy.DrawChartPlot(), Render failed. {0}", ex);
            }
            finally
            {
                p.Graphics.Restore(State);
            }
        }
        #endregion

        /// <summary>
        /// Raised only through OnDataSourceUpdated, which forwards updates from mData.
        /// </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        #region Member Data
        /// <summary>
        /// Null means the average must be built on the next update; the MA setters set it back to
        /// null to force a rebuild.
        /// </summary>
        private BarMovingAverage mMA = null;
        /// <summary>
        /// Created once per study and shared with each BarMovingAverage built, so subscribers stay
        /// attached across rebuilds.
        /// </summary>
        private DataSeries mData = new DataSeries();
        #endregion

        public DataDefinition DataDefinition
        {
            get
            {
                // Returns the average's static definition, whose primary field is what the
                // rounding and band wrappers read.
                return BarMovingAverage.DataDef;
            }
        }

        public IDataSource Data
        {
            get
            {
                // The same series returned by DataSeries, so both IDataProvider views see the same
                // points.
                return mData;
            }
        }
    }
}
