/*
 * Computes a moving average of bar prices, adaptive by default, and draws it as a line over the
 * price bars. Setters that change the computation drop the current BarMovingAverage and call
 * RecomputeStudy. OnRecomputeStudy then builds a new instance that writes into the long-lived
 * mData series, and OnUpdateStudy either builds one lazily or extends the existing one. Change
 * events from mData are re-raised as this study's DataSourceUpdated, so other consumers can read
 * the results through the IDataProvider members. Painting reads mMA.Data and draws it with one or
 * two pens, chosen by LineColorMode and shifted by Offset bars.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.ComponentModel;

using DALLEDEX;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Studies.Computations;

using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Configuration;

namespace DALLEDEX.T4Chart.Studies
{
    [Study("AMA", "Adaptive Moving Average (AMA)", StudyType.Overlay, StudyCategory.Overlay, Description = "An adaptive moving average of prices..", Enabled = true)]
    [Configurable("Adaptive Moving Average",
        "Displays an adaptive moving average overlayed over the price bars.")]
    [ChartTypeSupported(ChartType.Renko, true)]
    [ChartTypeSupported(ChartType.PointAndFigure, true)]
    class AMAStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        #region Locals

		MAType mMAType = MAType.Adaptive;
		MAPriceType mPriceType = MAPriceType.Closing;


		/// <summary>
		/// The period count is also shown in StudyName and returned as PreceedingIntervals.
		/// </summary>
		int mPeriods = 9;
		/// <summary>
		/// The fast and slow smoothing periods reach the computation only when mMAType is Adaptive;
		/// for other types they are stored but unused.
		/// </summary>
		int mFastSCPeriods = 2;
		int mSlowSCPeriods = 30;
		/// <summary>
		/// Affects drawing only, so changing it never triggers a recompute.
		/// </summary>
		int mOffset = 0;

		Color mLineColor = Color.Orange;
		int mLineThickness = 1;
        /// <summary>
        /// A null value means the computation must be rebuilt; OnUpdateStudy builds it on the next
        /// update.
        /// </summary>
        BarMovingAverage mMA = null;
        /// <summary>
        /// Created once and passed to every new BarMovingAverage, so the event subscription made in
        /// the constructors stays valid across rebuilds.
        /// </summary>
        DataSeries mData = new DataSeries();

        #endregion

        #region Public Properties

        /// <summary>
        /// Chooses between one pen and a rising/falling pair in DrawChartPlot, and decides which
        /// color properties FilterProperty hides.
        /// </summary>
        [PropertyConfig("Color Mode", "How to apply color to the line plot.")]
        [DefaultValue(LineColorMode.SingleColor)]
        public LineColorMode LineColorMode { get; set; } = LineColorMode.SingleColor;

        [PropertyConfig("Rising Color", "Line color when the line is rising.")]
        [DefaultValue(typeof(Color), "Orange")]
        public Color RisingLineColor { get; set; } = Color.Orange;

        [PropertyConfig("Falling Color", "Line color when the line is falling.")]
        [DefaultValue(typeof(Color), "OrangeRed")]
        public Color FallingLineColor { get; set; } = Color.OrangeRed;

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display MA Value", "Display the moving average value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayMASummary { get; set; } = true;

        #endregion

        #region Constructor

        public AMAStudy(ChartPanel panel, BarInterval interval, MarketData.IMarket market, string restoreID)
            : base(panel, interval, market, restoreID, "AMA")
        {
            // The series raises its own event; the lambda drops the sender so subscribers see this
            // study as the source.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public AMAStudy(BarDataSeries series)
            : base(series)
        {
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Exceptions from subscribers are caught and traced, so a failing handler does not
        /// propagate back into the series update that raised the event.
        /// </summary>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("AMAStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        #endregion

        #region Public Methods

        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize
        {
            get { return BarInterval; }
            set
            {
                BarInterval = value;
            }
        }

        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("AMA")]
        [DefaultOverridable(false)]
        public string Label
        {
            get { return CustomLabel; }
            set
            {
                // Only the empty string is replaced with the default; a null value is stored as is
                // and would leave StudyName as just "(9)".
                if (value == string.Empty)
                    value = "AMA";
                CustomLabel = value;
                OnConfigChanged();
            }
        }

		[PropertyConfig("Moving Avg Type",
			"The type of moving average to compute.")]
		[DefaultValue(MAType.Adaptive)]
		public MAType MAComputationType
		{
			get { return mMAType; }
			set
			{
				// Compares before assigning, so setting the current value again does not start a
				// full recompute.
				bool bRecompute = mMAType != value;
				mMAType = value;

				if (bRecompute)
				{
					// Clearing the instance first means that if an update runs before the
					// recompute, OnUpdateStudy builds a new instance with the new settings instead
					// of extending the old one.
					mMA = null;
					RecomputeStudy();
				}
			}
		}

        [PropertyConfig("Price Type",
           "The price to use in computing the exponential moving average [ Typical Price = (high + low + close)/3, " +
           "Weighted Price = (high + low + close + close)/4 ].")]
        [DefaultValue(MAPriceType.Closing)]
        public MAPriceType PriceType
		{
			get { return mPriceType; }
			set
			{
				bool bRecompute = mPriceType != value;
				mPriceType = value;
				if (bRecompute)
				{
					mMA = null;
					RecomputeStudy();
				}
			}
        }

		[PropertyConfig("Periods",
			"The number of periods to use in computing the moving average.",
            MinValue = 1, MaxValue = 10000)]
		[DefaultValue(9)]
		public int Periods
		{
			get { return mPeriods; }
			set
			{
				bool bRecompute = mPeriods != value;
				mPeriods = value;
				if (bRecompute)
				{
					mMA = null;
					RecomputeStudy();
				}

				// Raised even when the value did not change; the recompute above is the only part
				// that is skipped.
				OnConfigChanged();
			}
        }

        [PropertyConfig("Fast SC Periods",
            "Fast smoothing constant periods.", MinValue = 1, MaxValue = 10000)]
		[DefaultValue(2)]
		public int FastSCPeriods
		{
			get { return mFastSCPeriods; }
			set
			{
				// The setter itself does not enforce the MinValue/MaxValue range declared in the
				// attribute.
				bool bRecompute = mFastSCPeriods != value;
				mFastSCPeriods = value;
				if (bRecompute)
				{
					mMA = null;
					RecomputeStudy();
				}

				OnConfigChanged();
			}
        }

        [PropertyConfig("Slow SC Periods",
            "Slow smoothing constant periods.", MinValue = 1, MaxValue = 10000)]
		[DefaultValue(30)]
		public int SlowSCPeriods
		{
			get { return mSlowSCPeriods; }
			set
			{
				bool bRecompute = mSlowSCPeriods != value;
				mSlowSCPeriods = value;
				if (bRecompute)
				{
					mMA = null;
					RecomputeStudy();
				}

				OnConfigChanged();
			}
        }

		[PropertyConfig("Offset",
			"The number bars to offset the study by (positve value shifts the moving average to the right, negative value shifts it to the left).",
            MinValue = -10000, MaxValue = 10000)]
		[DefaultValue(0)]
		public int Offset
		{
			get { return mOffset; }
			set
			{
				// No recompute and no config-change notification; the new offset takes effect at
				// the next paint.
				mOffset = value;
			}
		}

		[PropertyConfig( "Line Color", "The color to the lines of this study.")]
        [DefaultValue(typeof(Color),"Orange")]
        public Color LineColor
		{
			get { return mLineColor; }
			set
			{
				mLineColor = value;
			}
		}

		/// <summary>
		/// A thickness of 0 is allowed; a GDI+ pen of width 0 draws a one-pixel line.
		/// </summary>
		[PropertyConfig("Line Thickness", "The thickness of the line.",
            MinValue = 0, MaxValue = 7)]
		[DefaultValue(1)]
		public int LineThickness
		{
			get { return mLineThickness; }
			set
			{
				mLineThickness = value;
			}
		}

        #endregion

        #region Study Overrides

        public override string Id
        {
            get { return UniqueId.ToString(); }
        }

        public override string StudyName
        {
            // For example, label "AMA" with 9 periods gives "AMA(9)".
            get { return $"{Label}({mPeriods})"; }
        }

        /// <summary>
        /// DateTime.MaxValue asks for the latest value; any other time uses the item nearest to it.
        /// A typical result is "AMA(9)  1.2345", with two spaces before the price.
        /// </summary>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty;

            // Before any data is computed, the summary shows the name without a value.
            if (mMA == null || mMA.Data.Count == 0)
                return new Summary(SummaryIcon.Line, StudyName, LineColor);

            BarMovingAverage.MAValue value = null;
            if (time != DateTime.MaxValue)
            {
                value = mMA.Data.GetNearestItem(time) as BarMovingAverage.MAValue;
            }
            else
            {
                value = mMA.Data.GetLastItem() as BarMovingAverage.MAValue;
            }

            if (DisplayMASummary)
            {
                // GetFormattedPrice formats the average the same way as the chart's prices.
                string fmt = GetFormattedPrice(value.MA);
                return new Summary(SummaryIcon.Line, $"{StudyName}  {fmt}", LineColor);
            }
            else
                return new Summary(SummaryIcon.Line, $"{StudyName}", LineColor);
        }

        #endregion

        #region IStudy Members

        public override StudyPosition DefaultPosition
        {
            get
            {
                return StudyPosition.Overlay;
            }
        }

        public override IValueScale CreateValueScale()
        {
            // An overlay shares the price panel's scale and never creates its own.
            throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
        }

        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            // Returns an empty range instead of the average's minimum and maximum.
            return new Range<double>();
        }

        public override TimeRange GetTimeRange()
        {
            // The time range comes from the computed output series, not from the source bars.
            return mData.SeriesTimeRange;
        }

        /// <summary>
        /// A 9-period average therefore reports 9 preceding intervals.
        /// </summary>
        public override int PreceedingIntervals { get { return Periods; } }

        protected override void OnUpdateStudy()
        {
            // The first update after construction, or after a setter cleared mMA, does a full
            // computation; later updates call Update on the same instance.
            if (mMA == null)
            {
                var dataProvider = BarDataProvider;
                mMA = new BarMovingAverage(dataProvider, mMAType, mPriceType, mPeriods, mData);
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
            var dataProvider = BarDataProvider;
            // Always builds a new instance whether or not mMA exists, so the whole series is
            // recomputed with the current settings.
            mMA = new BarMovingAverage(dataProvider, mMAType, mPriceType, mPeriods, mData);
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
            // mMA is kept, so the next OnUpdateStudy calls Update on it instead of rebuilding it.
            if (mMA != null)
                mMA.Reset();
            // The output series is cleared separately because it outlives any single
            // BarMovingAverage.
            mData.Clear();
        }

        #endregion

        #region IConfigurable2 Members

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

        /// <summary>
        /// Returning true hides the property. In SingleColor mode LineColor stays visible and the
        /// rising/falling colors are hidden; in TwoColor mode it is the other way round.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            if (propertyname == "LineColor")
                return LineColorMode != LineColorMode.SingleColor;
            else if (propertyname == "RisingLineColor" || propertyname == "FallingLineColor")
                return LineColorMode != LineColorMode.TwoColor;

            return IsPropertyFiltered(propertyname);
        }

        public bool IsEnabled(string propertyname)
        {
            // The MA-value option can be edited only while summaries are shown at all.
            if (propertyname == "DisplayMASummary")
                return DisplaySummary;
            
            return IsPropertyEnabled(propertyname); 
        }

        #endregion

        #region IDataProvider<DataSeriesUpdatedEventArgs>

        /// <summary>
        /// Returns the same mData instance that the computation writes into.
        /// </summary>
        public DataSeries DataSeries { get { return mData; } }

        #endregion     

        #region Private Methods

        private void DrawChartPlot(PaintArgs p)
        {
            // A buffered repaint clears the hit cache before the line is drawn again.
            if (p.IsBuffered)
                ClearHitCache();

            // An empty plot area, or no computed values, leaves the panel untouched.
            if (p.PlotRange.IsEmpty || mMA == null || mMA.Data.Count == 0)
                return;

            // The graphics state is saved here and restored in finally, even when drawing throws.
            GraphicsState gs = p.Graphics.Save();
            try
            {
                using (DisposableCollection dc = new DisposableCollection())
                {
                    if (LineColorMode == LineColorMode.SingleColor)
                    {
                        Pen linePen = new Pen(LineColor, LineThickness);
                        linePen.EndCap = LineCap.Round;
                        // Pens are registered with p.GC instead of being disposed in this method.
                        p.GC.Add(linePen);
                        // The "MA" column of the data definition picks which value of each item is
                        // drawn, shifted by mOffset bars.
                        this.DrawLinePlot(p, linePen, mMA.Data, mMA.DataDefinition["MA"], mOffset);
                    }
                    else
                    {
                        Pen risingPen = new Pen(RisingLineColor, LineThickness);
                        risingPen.EndCap = LineCap.Round;
                        p.GC.Add(risingPen);
                        Pen fallingPen = new Pen(FallingLineColor, LineThickness);
                        fallingPen.EndCap = LineCap.Round;
                        p.GC.Add(fallingPen);
                        // The two-pen overload draws each segment with the rising or falling pen
                        // depending on the line's direction.
                        this.DrawLinePlot(p, risingPen, fallingPen, mMA.Data, mMA.DataDefinition["MA"], mOffset);
                    }
                }
            }
            catch (Exception ex)
            {
                // Render errors are logged and swallowed, so one failed study does not stop the
                // rest of the chart from painting.
                Tracing.ErrorTrace("AMAStudy.DrawChartPlot(), Render failed. {0}", ex);
            }
            finally
            {
                p.Graphics.Restore(gs);
            }
        }

        #endregion

        #region Public Events

        /// <summary>
        /// Raised through OnDataSourceUpdated each time mData reports a change.
        /// </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        #endregion

        #region Public Properties

        /// <summary>
        /// The definition is shared with BarMovingAverage, so its "MA" column matches the one used
        /// when painting.
        /// </summary>
        public DataDefinition DataDefinition { get { return BarMovingAverage.DataDef; } }

        public IDataSource Data { get { return mData; } }

        #endregion
    }
}
