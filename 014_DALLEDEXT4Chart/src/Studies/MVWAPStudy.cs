/*
 * Draws a moving-average-smoothed VWAP line on the price panel, with optional standard-deviation
 * bands around it. OnRecomputeStudy builds a BarVWAP over the bar provider and hands it mData. It
 * then builds two exponential moving averages of the VWAP output: one over its primary field for
 * the line, and one over its STDDEV field for the band width. Both full recomputes and incremental
 * updates run the VWAP before the two averages, because both averages read its data. Painting
 * draws the smoothed line and, when StdDeviations is above zero, upper and lower bands from a
 * wrapper that combines both averages. The IDataProvider members publish mData and forward its
 * update events.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.DataProvider.Specialized;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// This study shows the VWAP and optional standard deviation bands from the VWAP.
    /// </summary>
    [Study("MVWAP", "Moving Volume Weighted Average Price (MVWAP)", StudyType.Overlay, StudyCategory.Overlay, Description = "A moving average smoothed version of the VWAP.", Enabled = true)]
    [Configurable("MVWAP", "Displays an overlay of MVWAP.", UserDefaults = true)]
    class MVWAPStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        #region Member veriables

        /// <summary>
        /// DisplayMVWAPSummary only matters while this is true: GetSummary returns an empty summary
        /// first, and IsEnabled disables the value option when this is off.
        /// </summary>
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display MVWAP Value", "Display the MVWAP summary value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayMVWAPSummary { get; set; } = true;

        #endregion // Member variables

        #region Member veriables

        /// <summary>
        /// Length of both exponential moving averages built in OnRecomputeStudy, so the line and
        /// the band width are smoothed over the same number of bars.
        /// </summary>
        private int mPeriods = 14;

        /// <summary>
        /// Passed to each new BarVWAP; changing it also discards mVWAP so the next update rebuilds
        /// rather than updating a VWAP built with the old price type.
        /// </summary>
        private MAPriceType mPriceType = MAPriceType.Typical;
        /// <summary>
        /// Band multiplier read only at paint time through BandDataSourceWrapper, so changing it
        /// needs no recompute; zero or below hides the bands.
        /// </summary>
        private double mBandDeviations = 2.0;

        private Color mLineColor = Color.Blue;
        private Color mBandLineColor = Color.Green;
        private int mLineThickness = 1;

        /// <summary>
        /// Null before the first recompute and after a PriceType change; OnUpdateStudy treats null
        /// as the signal to rebuild everything instead of updating incrementally.
        /// </summary>
        private BarVWAP mVWAP = null;
        /// <summary>
        /// mMA smooths the VWAP primary field and feeds both the plotted line and the summary
        /// value; mStdMA smooths the VWAP STDDEV field used as the band width.
        /// </summary>
        private MovingAverage mMA = null;
        private MovingAverage mStdMA = null;
        /// <summary>
        /// Never reassigned in this class: the constructor subscribes to its update event, each new
        /// BarVWAP receives this same series, and a reset clears it rather than replacing it.
        /// </summary>
        private DataSeries mData = new DataSeries();
        #endregion

        #region Construction

        public MVWAPStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, "MVWAP")
        {
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Re-raises mData's update with the study as sender, so IDataProvider consumers see the
        /// study as the source; subscriber exceptions are traced and swallowed so they do not
        /// escape into the series update that fired them.
        /// </summary>
        void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("MVWAPStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }
        #endregion
        #region Configurable properties

        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize
        {
            get
            {
                return BarInterval;
            }
            set
            {
                BarInterval = value;
            }
        }

        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("MVWAP")]
        [DefaultOverridable(false)]
        public string Label
        {
            get
            {
                return CustomLabel;
            }
            set
            {
                // Only the empty string falls back to the default label; null is stored as given.
                if (value == string.Empty)
                {
                    value = "MVWAP";
                }
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("Price Type", "The price to use in computing the simple moving average [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].")]
        [UserLevel(ConfigUserLevel.Advanced)]
        [DefaultValue(MAPriceType.Typical)]
        public MAPriceType PriceType
        {
            get
            {
                return mPriceType;
            }
            set
            {
                // Only a real change triggers the rebuild; assigning the current value leaves the
                // computed series untouched.
                bool recompute = (mPriceType != value);
                mPriceType = value;
                if (recompute)
                {
                    // Clearing mVWAP makes a later OnUpdateStudy take the full rebuild path as
                    // well.
                    mVWAP = null;
                    RecomputeStudy();
                }
            }
        }

        [PropertyConfig("Smoothing Periods", "The number of periods to use for the moving average.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(14)]
        public int Periods
        {
            get
            {
                return mPeriods;
            }
            set
            {
                // Unlike PriceType, mVWAP is not cleared here; the rebuild relies on
                // RecomputeStudy alone.
                bool recompute = (mPeriods != value);
                mPeriods = value;
                if (recompute)
                {
                    RecomputeStudy();
                }
            }
        }

        [PropertyConfig("Std Deviations", "The number of standard deviations to chart above and below the MVWAP.", MinValue = 0.0, MaxValue = 20.0, ValueIncrement = 0.25, DisplayDecimals = 2)]
        [DefaultValue(2.0)]
        public double StdDeviations
        {
            get
            {
                return mBandDeviations;
            }
            set
            {
                mBandDeviations = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("VWAPLine Color", "The color to draw the MVWAP line.")]
        [DefaultValue(typeof(Color), "Blue" )]
        public Color LineColor
        {
            get
            {
                return mLineColor;
            }
            // The color and thickness setters raise no config change; the new values are simply
            // read on the next paint.
            set
            {
                mLineColor = value;
            }
        }

        [PropertyConfig("Band Line Color", "The color to draw the band lines.")]
        [DefaultValue(typeof(Color), "Green" )]
        public Color BandLineColor
        {
            get
            {
                return mBandLineColor;
            }
            set{
            mBandLineColor = value;
            }
        }

        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7)]
        [DefaultValue(1)]
        public int LineThickness
        {
            get
            {
                return mLineThickness;
            }
            set{
            mLineThickness = value;
            }
        }

        #endregion
        #region IStudy members

        public override string Id
        {
            get { return UniqueId.ToString(); }
        }

        public override string StudyName
        {
            get { return string.Format("{0}", Label); }
        }

        /// <summary>
        /// With DateTime.MaxValue the latest smoothed value is shown, otherwise the point nearest
        /// the given time. The value comes from mMA, so it is the smoothed VWAP rather than the raw
        /// VWAP, formatted by the market's price display rules. With no averaged points yet, or the
        /// value option off, only the name and line color are shown.
        /// </summary>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty;

            if (mMA.Data.Count == 0 || !DisplayMVWAPSummary )
            {
                return new Summary(SummaryIcon.Line, StudyName, LineColor);
            }

            MovingAverage.MAValue val = null;
            if (time != DateTime.MaxValue)
            {
                val = mMA.Data.GetNearestItem(time) as MovingAverage.MAValue;
            }
            else
            {
                val = mMA.Data.GetLastItem() as MovingAverage.MAValue;
            }

            string text = Market.PriceToDisplay(val.Value);
            return new Summary(
                    SummaryIcon.Line,
                    string.Format("{0}  {1}", StudyName, text),
                    LineColor);
        }

        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Overlay; }
        }

        public override IValueScale CreateValueScale()
        {
            throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
        }

        public override T4Grid.Types.Range<double> GetScaleValueRange(TimeRange range)
        {
            // We don't want this to influence the regular price scale
            return T4Grid.Types.Range<double>.Empty;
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
        /// Incremental path: the VWAP must update before the two averages because both are computed
        /// from mVWAP.Data.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            if (mVWAP == null)
            {
                OnRecomputeStudy();
            }
            else
            {
                mVWAP.Update();
                mMA.Update();
                mStdMA.Update();
            }
        }


        /// <summary>
        /// Builds new VWAP and average objects on every call, dropping any previous ones, while
        /// mData is reused by the new BarVWAP; the ReCompute calls follow the same VWAP-first order
        /// as OnUpdateStudy.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            BarDataProvider barProvider = BarDataProvider;
            mVWAP = new BarVWAP(barProvider, mPriceType, mData);
            mMA = new MovingAverage(mVWAP.Data, BarVWAP.DataDef.PrimaryField, MAType.EMA, mPeriods);
            mStdMA = new MovingAverage(mVWAP.Data, BarVWAP.DataDef["STDDEV"], MAType.EMA, mPeriods);

            mVWAP.ReCompute();
            mMA.ReCompute();
            mStdMA.ReCompute();
        }

        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        protected override void OnResetStudy()
        {
            mData.Clear(); 
        }

        #endregion

        #region IDataProvider Members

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

		/// <summary>
		/// A new category object is created on every access, keyed by the study's unique id and
		/// current name.
		/// </summary>
		public IConfigCategory ConfigCategory => new SimpleConfigCategory( UniqueId, StudyName );

		public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        #endregion

        #region IConfigurable2 Members

        /// <summary>
        /// Ties the value option to the master summary switch; every other property uses the base
        /// class rules.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            if (propertyname == "DisplayMVWAPSummary")
                return DisplaySummary;
       
            return IsPropertyEnabled(propertyname);
        }

        #endregion

		#region Private methods

		/// <summary>
		/// A buffered paint clears the hit cache first. Nothing is drawn while the plot range is
		/// empty or no VWAP points exist. The graphics state is restored in finally so changes made
		/// while drawing do not affect later painting, and rendering errors are traced rather than
		/// thrown out of Paint.
		/// </summary>
		private void DrawChartPlot(PaintArgs p)
		{
			if (p.IsBuffered)
			{
				ClearHitCache();
			}

			if (p.PlotRange.IsEmpty || mVWAP == null || mVWAP.Data.Count == 0)
				return;

			GraphicsState state = p.Graphics.Save();
			try
			{
                // Both pens are registered with the collection so they are disposed when the using
                // block ends, even if drawing throws.
                using (DisposableCollection dispose = new DisposableCollection())
				{
					Pen linepen = new Pen(mLineColor, mLineThickness);
					linepen.EndCap = LineCap.Round;
                    dispose.Add(linepen);

					Pen bandpen = new Pen(mBandLineColor, mLineThickness);
					bandpen.EndCap = LineCap.Round;
                    dispose.Add(bandpen);

					// The main line plots the smoothed VWAP from mMA, not the raw series in mData.
					this.DrawLinePlot(p, linepen, mMA.Data, mMA.DataDefinition.PrimaryField);

					if (mBandDeviations > 0.0)
					{
						// Draw upper/lower bands
						BandDataSourceWrapper bands =
							new BandDataSourceWrapper(
								mMA.Data, mMA.DataDefinition.PrimaryField,
								mStdMA.Data, mStdMA.DataDefinition.PrimaryField, mBandDeviations, true);

						// The TOP and BOT fields of one wrapper, built from mMA, mStdMA and the
						// multiplier, are drawn with the same band pen.
						this.DrawLinePlot(p, bandpen, bands, bands.DataDefinition["TOP"]);
						this.DrawLinePlot(p, bandpen, bands, bands.DataDefinition["BOT"]);
					}
				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("MVWAPStudy.DrawChartPlot(), Exception during rendering: {0}", ex.ToString());
			}
			finally
			{
				p.Graphics.Restore(state);
			}
		}

		#endregion

		#region IDataProvider Members

		/// <summary>
		/// Describes fields with the VWAP definition, matching mData, the raw VWAP series
		/// published by Data.
		/// </summary>
		public DataDefinition DataDefinition => BarVWAP.DataDef;

		/// <summary>
		/// Publishes mData, the series handed to BarVWAP, not the smoothed averages that are
		/// painted.
		/// </summary>
		public IDataSource Data => mData;

		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		#endregion
	}
}
