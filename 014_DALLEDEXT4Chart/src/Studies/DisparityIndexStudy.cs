/*
 * Computes and draws a disparity index, the percentage by which each bar's close lies above or
 * below a moving average of the chosen type and price. The average is a BarMovingAverage over the
 * study's bar data, and for the adaptive type it is also given fast and slow smoothing periods
 * before it computes. OnRecomputeStudy rebuilds the average and the whole series; OnUpdateStudy
 * advances the average and extends the series. Both fill mData through ComputeStudy, and the
 * series is published through IDataProvider and painted as a histogram with a solid zero line.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Chart;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.Studies.Computations;


namespace DALLEDEX.T4Chart.Studies
{
    [Study("DX", "Disparity Index (DX)", StudyType.Indicator, StudyCategory.Oscillator, 
        Description = "A percentage display of the latest close to a choosen moving average.",
        Enabled = true)]
    [Configurable("Disparity Index", "A percentage display of the latest close to a choosen moving average.",
        UserDefaults = true)]
    class DisparityIndexStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        [PropertyConfig("Bar Interval", "Bar size for this study.", 
            Restorable = false)]
        [RequiresRole(UserRole.Standard)]
        [DefaultOverridable(false)]
        public BarInterval BarSize
        {
            get { return BarInterval; }
            set { BarInterval = value; }
        }

        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("DX")]
        [DefaultOverridable(false)]
        public string Label
        {
            get { return base.CustomLabel; }
            set
            {
                // Only an empty string falls back to the default label; a null value is stored as
                // given.
                if (value == string.Empty)
                    value = "DX";

                base.CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("Moving Average Type", "The type of moving average to use for this indicator.")]
        [DefaultValue(MAType.SMA)]
        public MAType MovingAverageType
        {
            get { return mMAType; }
            set
            {
                // Changing the type drops the current average so the recompute builds one of the
                // new type.
                if (mMAType != value)
                {
                    mMAType = value;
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
                if (mPriceType != value)
                {
                    // Dropping the average discards the one built for the old price type before
                    // the recompute replaces it.
                    mPriceType = value;
                    mMA = null;
                    RecomputeStudy();
                }
            }
        }

        [PropertyConfig("Periods", "The number of periods to use in computing the moving average.", 
            MinValue = 1, MaxValue = 10000)]
        [DefaultValue(14)]
        public int Periods
        {
            get { return mPeriods; }
            set
            {
                // A changed period count triggers a full recompute; the change notification below
                // is raised even when the value did not change.
                if (mPeriods != value)
                {
                    mPeriods = value;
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
                // A change rebuilds the average even when the type is not adaptive and the value
                // is not passed on.
                if (mFastSCPeriods != value)
                {
                    mFastSCPeriods = value;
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
                // Handled the same way as FastSCPeriods: any change rebuilds the average.
                if (mSlowSCPeriods != value)
                {
                    mSlowSCPeriods = value;
                    mMA = null;
                    RecomputeStudy();
                }

                OnConfigChanged();
            }
        }

        [PropertyConfig("Indicator Color", "The color to draw the indicator.")]
        [DefaultValue(typeof(Color), "Blue")]
        public Color IndicatorColor
        {
            get { return mIndicatorColor; }
            set { mIndicatorColor = value; }
        }

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display DX Value", "Display the disparity index value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayDXSummary { get; set; } = true;

        #region Constructors

        public DisparityIndexStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, "DX")
        {
            // Field initialisers run before this body, so mData already exists; its update events
            // are re-raised as this study's DataSourceUpdated with the study as sender.
            mData.DataSourceUpdated += delegate(object sender, DataSeriesUpdatedEventArgs e) { this.OnDataSourceUpdated(e); };
        }

        /// <summary>
        /// Subscriber exceptions are logged and swallowed so they do not propagate back into the
        /// data series update.
        /// </summary>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception x)
                {
                    Tracing.ErrorTrace("DisparityIndexStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", x);
                }
            }
        }

        #endregion

        #region Public IStudy Methods

        public override string Id { get { return this.UniqueId.ToString(); } }
        public override string StudyName { get { return string.Format("{0}({1})", this.Label, mPeriods); } }

        /// <summary>
        /// Returns an empty summary when summaries are off, only the name when there is no data or
        /// the value display is off, and otherwise text such as "DX(14)  5.00".
        /// </summary>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty;

            if (mData.Count == 0 || !DisplayDXSummary)
                return new Summary(SummaryIcon.Line, this.StudyName, this.IndicatorColor);
                
            DXValue item = null;

            // DateTime.MaxValue selects the latest point; any other time picks the point nearest
            // to it.
            if (time != DateTime.MaxValue)
                item = mData.GetNearestItem(time) as DXValue;
            else
                item = mData.GetLastItem() as DXValue;

            string val = string.Format("{0:N2}", item.DI);

            return new Summary(SummaryIcon.Line, string.Format("{0}  {1}", this.StudyName, val), this.IndicatorColor);
        }

        public override StudyPosition DefaultPosition { get { return StudyPosition.Separate; } }

        #endregion

        #region Internal IStudy Methods

        public override IValueScale CreateValueScale()
        {
            ValueScaleOptions opts = new ValueScaleOptions();
            opts.BehaviorOptions |= ScaleBehavior.ScaleTight;

            ValueScale scale = new ValueScale(Panel, opts);
            // Two decimals on the scale, matching the N2 format used for the summary and the data
            // field.
            scale.Decimals = 2;

            return scale;
        }

        /// <summary>
        /// The value range is taken only over the requested time range, not over the whole series.
        /// </summary>
        public override DALLEDEX.T4Grid.Types.Range<double> GetScaleValueRange(TimeRange range)
        {
            return mData.GetValueRange(range);
        }

        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        /// <summary>
        /// Two bars of history beyond the period count, e.g. 16 for the default 14.
        /// </summary>
        public override int PreceedingIntervals { get { return Periods + 2; } }

        protected override void OnUpdateStudy()
        {
            if (mMA == null)
            {
                BarDataProvider provider = this.BarDataProvider;
                mMA = new BarMovingAverage(provider, mMAType, mPriceType, mPeriods);

                // The smoothing periods must be set before ReCompute so that the first computation
                // of an adaptive average uses them.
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

            // An empty series starts from the first average point; otherwise computing resumes at
            // the index stored in the last point, that index included.
            if (mData.Count == 0)
                ComputeStudy(null);
            else
            {
                DXValue start = mData.GetLastItem() as DXValue;
                ComputeStudy(start);
            }
        }

        protected override void OnRecomputeStudy()
        {
            // Clearing first lets ComputeStudy(null) rebuild every point against the newly created
            // average.
            mData.Clear();

            BarDataProvider provider = this.BarDataProvider;
            mMA = new BarMovingAverage(provider, mMAType, mPriceType, mPeriods);

            if (mMAType == MAType.Adaptive)
            {
                mMA.SetExConfig("FastSCPeriods", mFastSCPeriods);
                mMA.SetExConfig("SlowSCPeriods", mSlowSCPeriods);
            }

            mMA.ReCompute();

            ComputeStudy(null);
        }

        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        protected override void OnResetStudy()
        {
            mData.Clear();
            // Releasing the average makes the next update rebuild it, including the adaptive
            // settings.
            if (mMA != null)
            {
                mMA.Reset();
                mMA = null;
            }
        }

        #endregion

        #region IConfigurable2 Members

        public string ObjectName { get { return StudyName; } }
        public string ObjectId { get { return Id; } }
        public string Category { get { return Panel.Category; } }
        public IConfigCategory ConfigCategory { get { return Panel.ConfigCategory; } }

        /// <summary>
        /// The smoothing-period properties are hidden unless the adaptive average is selected,
        /// since only that type receives them.
        /// </summary>
        public bool FilterProperty(string propertyname) 
        {
            if (propertyname == "FastSCPeriods" && mMAType != MAType.Adaptive)
                return true;

            if (propertyname == "SlowSCPeriods" && mMAType != MAType.Adaptive)
                return true;

            return IsPropertyFiltered(propertyname);
        }

        public bool IsEnabled(string propertyname)
        {
            // The DX value option can be edited only while summaries as a whole are shown.
            if (propertyname == "DisplayDXSummary")
                return DisplaySummary;

            return IsPropertyEnabled(propertyname);
        }

        #endregion

        #region Private Methods

        private MAType mMAType = MAType.SMA;
        private MAPriceType mPriceType = MAPriceType.Closing;
        private int mPeriods = 14;

        private int mFastSCPeriods = 2;
        private int mSlowSCPeriods = 30;

        private Color mIndicatorColor = Color.Blue;

        /// <summary>
        /// Average the index is measured against; null means the next update must rebuild it.
        /// </summary>
        private BarMovingAverage mMA = null;

        static readonly DataDefinition DataDef;

        /// <summary>
        /// Builds the shared definition once; its field is named "DI", which DrawChartPlot uses to
        /// look it up.
        /// </summary>
        static DisparityIndexStudy()
        {
            DataDef = new DataDefinition("DX",
                typeof(DXValue));

            DataDef.AddDataField(
                new DataField<DXValue, double>("DI", v => v.DI, true, "{0:N2}", false, true));
        }

        /// <summary>
        /// Immutable point of the series; DataIndex is the position in the moving-average data and
        /// is where incremental updates resume.
        /// </summary>
        public class DXValue : IDataPointValue, IDataSourceValue
        {
            private readonly DateTime mTime;

            public readonly double DI;
            public readonly int DataIndex;

            public DXValue(DateTime time, double di, int idx)
            {
                mTime = time;

                this.DI = di;
                this.DataIndex = idx;
            }

            #region IDataPointValue Members

            public double Value { get { return this.DI; } }
            public DateTime Time { get { return mTime; } }

            #endregion

            #region IDataSourceValue Members

            /// <summary>
            /// The data-source view returns the point object itself rather than the number.
            /// </summary>
            object IDataSourceValue.Value { get { return this; } }

            #endregion
        }

        // Set the data definition and
        // data series
        DataSeries mData = new DataSeries();
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        // Data Provider for accessing
        // this studies data.
        public DataDefinition DataDefinition { get { return DataDef; } }
        public IDataSource Data { get { return mData; } }

        private void DrawChartPlot(PaintArgs p)
        {
            // Clear the cache if this is a bufferred paint
            if (p.IsBuffered)
                ClearHitCache();

            // Nothing is drawn until the average has produced at least one point.
            if (p.PlotRange.IsEmpty || mMA == null || mMA.Data.Count == 0)
                return;

            // The graphics state is restored in finally so the shared Graphics is left unchanged
            // even after an exception.
            GraphicsState gstate = p.Graphics.Save();

            try
            {
                using (DisposableCollection disposer = new DisposableCollection())
                {
                    Pen border = Pens.Black;
                    // The bar fill comes from the graphics context in the indicator colour, while
                    // the border uses the shared black pen.
                    Brush fill = p.GC.GetBrush(mIndicatorColor);
                    this.DrawHistogramPlot(p, border, fill, mData, DataDefinition["DI"], .75f);

                    // The zero line is drawn after the histogram so it stays visible across the
                    // bars.
                    this.DrawZeroLine(p, 0, LineStyle.Solid);
                }
            }
            catch (Exception x)
            {
                // Rendering errors are logged and not rethrown, so the exception does not leave
                // Paint.
                Tracing.ErrorTrace("DisparityIndexStudy.DrawChartPlot(), Exception during rendering: {0}", x.ToString());
            }
            finally
            {
                p.Graphics.Restore(gstate);
            }
        }

        /// <summary>
        /// Appends one DX point for each average entry from startpt's index (or 0 when null) to the
        /// end of the average data.
        /// </summary>
        private void ComputeStudy(DXValue startpt)
        {
            if (mMA == null || mMA.Data.Count == 0)
                return;

            // Enforces the same lower bound as the MinValue of 1 on the Periods property.
            if (mPeriods < 1)
            {
                Tracing.ErrorTrace("DisparityIndexStudy.ComputeStudy(), Invalid Periods value. Minimum of 1 period required to compute DX.");
                return;
            }
            
            int start = 0;
            if (startpt != null)
                start = startpt.DataIndex;

            // BeginUpdate and EndUpdate bracket the whole batch, with EndUpdate in finally so the
            // series always leaves update mode.
            mData.BeginUpdate();

            try
            {
                for (int i = start; i < mMA.Data.Count; ++i)
                {
                    BarMovingAverage.MAValue ma = (mMA.Data[i] as BarMovingAverage.MAValue);
                    // The bar is the average's own bar, with no backward shift, and its time
                    // becomes the point's time.
                    IBarDataPoint bar = this.BarData[ma.DataIndex];

                    // Example: a close of 105 against an average of 100 gives 100 × (5 / 100) =
                    // 5.0, and a close of 95 gives −5.0; an average of 0 yields infinity or NaN in
                    // double arithmetic rather than an exception.
                    double val = 100.0 * ((bar.Close - ma.Value) / ma.Value);
                    mData.AddDataPoint(new DXValue(bar.Time, val, i));
                }
            }
            catch (Exception x)
            {
                // A failure ends the loop; points added before it stay in the series.
                Tracing.ErrorTrace("DisparityIndexStudy.ComputeStudy(), Computation failed. {0}", x);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        #endregion
    }
}
