using System;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.MarketData;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

using DALLEDEX.T4Chart.Studies.Computations;

namespace DALLEDEX.T4Chart.Studies
{
	/// <summary>
	/// Summary description for ChaikinOscillatorStudy.
	/// </summary>
	[Study("CHIOSC", "Chaikin Oscillator", StudyType.Indicator, StudyCategory.Oscillator, Description="A difference of two exponential moving averages of the accumulation/distribution line.", Enabled=true)]
	[Configurable("Chaikin Oscillator Study", "Displays a difference of two exponential moving averages of the accumulation/distribution line.", UserDefaults=true)]
	class ChaikinOscillatorStudy : Study, IConfigurable2, IConfigurable, IDataProvider
	{
		#region Members

		/// <summary>
		/// Period of the first EMA of the accumulation/distribution line. Changing it through
		/// MAPeriods1 rebuilds the whole computation chain.
		/// </summary>
		private int mPeriods1 = 3;
		private int mPeriods2 = 10;
		private Color mLineColor = Color.Purple;
		private int mLineThickness = 1;

		/// <summary>
		/// Computation chain: mAccDist feeds mEMA1 and mEMA2, and mDiff subtracts their "EMA"
		/// fields into mData. All four are null until the first update.
		/// </summary>
		BarAccDist mAccDist = null;
		EMA mEMA1 = null;
		EMA mEMA2 = null;
		Difference mDiff = null;

		/// <summary>
		/// Output series published through IDataProvider. Its updates are re-raised as this study's
		/// DataSourceUpdated event.
		/// </summary>
		ChartData.DataSeries mData = new ChartData.DataSeries();

		#endregion

		#region Constructor

        /// <summary>
        /// This instantiates the object from serialized data when restoring a page.
        /// </summary>
        /// <param name="chart"></param>
        public ChaikinOscillatorStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, "CHIOSC")
        {
			// Forwards every change to mData to this study's own consumers, so they never
			// subscribe to the internal series directly.
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

		/// <summary>
		/// Re-raises a series update to subscribers. A handler that throws is traced and swallowed,
		/// so a failing consumer cannot stop the computation that raised the update.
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
                    global::Tracing.ErrorTrace("ChaikinOscillatorStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
				}
			}
		}

		#endregion

		#region Configurable Properties

		[RequiresRole(UserRole.Standard)]
		[PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false), DefaultOverridable(false)]
		public BarInterval BarSize
		{
			get { return BarInterval; }
			set { BarInterval = value; }
		}

		[PropertyConfig("Custom Label", "Custom label for this study.")]
		[DefaultValue("CHIOSC"), DefaultOverridable(false)]
		public string Label
		{
			get { return CustomLabel; }
			set
			{
				// An empty label falls back to the study code, so StudyName always has a prefix. A
				// null value is stored as it is.
				if (value == string.Empty)
				{
					value = "CHIOSC";
				}

				CustomLabel = value;
				OnConfigChanged();
			}
		}
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("EMA 1 Periods", "The number of periods to use in computing the first moving average.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(3)]
        public int MAPeriods1
        {
            get
            {
                return mPeriods1;
            }
            set
            {
                // The chain is rebuilt only when the value actually changes, so setting the same
                // period again costs nothing.
                bool recompute = mPeriods1 != value;
                mPeriods1 = value;

                if (recompute)
                {
                    RecomputeStudy();
                }
            }
        }

		[PropertyConfig("EMA 2 Periods", "The number of periods to use in computing the second moving average.", MinValue = 1, MaxValue = 10000)]
		[DefaultValue(10)]
		public int MAPeriods2
		{
			get
			{
				return mPeriods2;
			}
			set
			{
				bool recompute = mPeriods2 != value;
				mPeriods2 = value;

				if (recompute)
				{
					RecomputeStudy();
				}
			}
		}

        [PropertyConfig("Display Oscillator Value", "Display the oscillator value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayOscSummary { get; set; } = true;

        [PropertyConfig("Line Color", "The color to draw the chaikin oscillator line.")]
		[DefaultValue(typeof(Color), "Green")]
		public Color LineColor
		{
			get
			{
				return mLineColor;
			}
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
			set { mLineThickness = value; }
		}
        #endregion

        #region IStudy Implementation

        /// <summary>
        /// A string to uniquely identify the study.
        /// </summary>
        /// <remarks>
        /// This is used by the platform to populate menus.
        /// </remarks>
        public override string Id
        {
            get { return UniqueId.ToString(); }
        }

        public override string StudyName
        {
            // Label plus both periods, e.g. "CHIOSC(3,10)" with the defaults.
            get { return string.Format("{0}({1},{2})", this.Label, mPeriods1, mPeriods2); }
        }

        /// <summary>
        /// Gets the graph summary text.
        /// </summary>
        /// <param name="time">The date time o retrieve the summary for</param>
        /// <returns></returns>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
            {
                return Summary.Empty;
            }

            // With no data, or with the value display turned off, only the name and colour are
            // shown.
            if (mData.Count == 0 || !DisplayOscSummary)
            {
                return new Summary(SummaryIcon.Line, StudyName, LineColor);
            }

            Difference.DiffValue nearest = null;
            // DateTime.MaxValue asks for the latest value rather than the value nearest a time.
            if (time != DateTime.MaxValue)
            {
                nearest = mData.GetNearestItem(time) as Difference.DiffValue;
            }
            else
            {
                nearest = mData.GetLastItem() as Difference.DiffValue;
            }

            // "N0" rounds the oscillator to a whole number with group separators, e.g. 12345.6
            // shows as "12,346".
            return new Summary(SummaryIcon.Line, string.Format("{0}  {1:N0}", StudyName, nearest.Difference), LineColor);
        }

		/// <summary>
		/// The default position where this study should reside.
		/// </summary>
		public override StudyPosition DefaultPosition
		{
			get { return StudyPosition.Separate; }
		}
		
		/// <summary>
		/// Creates a value scale for this study.
		/// </summary>
		/// <returns></returns>
		public override IValueScale CreateValueScale()
		{
			ValueScaleOptions valueScaleOptions = new ValueScaleOptions();
			ValueScale valueScale = new ValueScale(Panel, valueScaleOptions);

			return valueScale;
		}

		/// <summary>
		/// Gets the vertical range of the study.
		/// </summary>
		/// <param name="range">Time Range</param>
		/// <returns>The vertical range of the study for the specified time range.</returns>
        public override Range<double> GetScaleValueRange(TimeRange range)
		{
			return mData.SeriesValueRange;
		}

		/// <summary>
		/// Gets the horizontal range of the data.
		/// </summary>
		/// <returns></returns>
        public override TimeRange GetTimeRange()
		{
			return mData.SeriesTimeRange;
		}

		/// <summary>
		/// Gets the number of data intervals required to render the study without errors.
		/// </summary>
		public override int PreceedingIntervals
		{
			// The longer EMA decides how much history is needed, e.g. 10 with the default periods
			// 3 and 10.
			get { return Math.Max(mPeriods1, mPeriods2); }
		}

		/// <summary>
		/// Updates the entire study when the study is first created or 
		/// new data arrives without a time range overlap.
		/// </summary>
		protected override void OnUpdateStudy()
		{
			// Create the computation required to show the accumulation/distribution line of the study.
			if (mAccDist == null)
			{
				BarDataProvider bdp = this.BarDataProvider;
				mAccDist = new BarAccDist(bdp);
				mEMA1 = new EMA(mAccDist, mAccDist.DataDefinition["ACCDIST"], mPeriods1);
				mEMA2 = new EMA(mAccDist, mAccDist.DataDefinition["ACCDIST"], mPeriods2);
				mDiff = new Difference(mEMA1, mEMA1.DataDefinition["EMA"], mEMA2, mEMA2.DataDefinition["EMA"], 
					Difference.DifferenceType.Difference, mData);

				mAccDist.ReCompute();
				mEMA1.ReCompute();
				mEMA2.ReCompute();
				mDiff.ReCompute();
			}
			else
			{
				mAccDist.Update();
				mEMA1.Update();
				mEMA2.Update();
				mDiff.Update();
			}
		}

		/// <summary>
		/// Recomputes the entire study when the study's configuration changes,
		/// such as colors or periods.
		/// </summary>
		protected override void OnRecomputeStudy()
		{
			// A full rebuild creates fresh computations so that new periods take effect. mDiff
			// writes into the same mData, so consumers keep their reference to it.
			BarDataProvider bdp = this.BarDataProvider;
			mAccDist = new BarAccDist(bdp);
			mEMA1 = new EMA(mAccDist, mAccDist.DataDefinition["ACCDIST"], mPeriods1);
			mEMA2 = new EMA(mAccDist, mAccDist.DataDefinition["ACCDIST"], mPeriods2);
			mDiff = new Difference(mEMA1, mEMA1.DataDefinition["EMA"], mEMA2, mEMA2.DataDefinition["EMA"], 
				Difference.DifferenceType.Difference, mData);

			// Same dependency order as the incremental path: source first, then both EMAs, then
			// the difference.
			mAccDist.ReCompute();
			mEMA1.ReCompute();
			mEMA2.ReCompute();
			mDiff.ReCompute();
		}

		/// <summary>
		/// Renders the study.
		/// </summary>
		/// <param name="p"></param>
		public override void Paint(PaintArgs p)
		{
			DrawChartPlot(p);
		}

		/// <summary>
		/// Resets any computed values.
		/// </summary>
		protected override void OnResetStudy()
		{
			mData.Clear();
		}

		#endregion

		#region IConfigurable2 Implementation

		public string ObjectName
		{
			get { return this.StudyName; }
		}

		public string ObjectId
		{
			get { return this.Id; }
		}

		public string Category
		{
			get { return Panel.Category; }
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
			// The oscillator value option is only editable while summaries are shown at all.
			if (propertyname == "DisplayOscSummary")
			{
				return DisplaySummary;
			}
			return IsPropertyEnabled(propertyname);
		}

		#endregion

		#region Rendering

		// Draws the chart event-based plot.
		private void DrawChartPlot(PaintArgs p)
		{
			// A buffered repaint discards the previous hit-test regions before drawing.
			if (p.IsBuffered)
			{
				this.ClearHitCache();
			}

			// No ranges to indicate we're not ready or not showing.
			if (p.PlotRange.IsEmpty || mAccDist == null || mAccDist.Data.Count == 0)
			{
				return;
			}

			// Must draw in the plot panel.
			GraphicsState savedState = p.Graphics.Save();
			try
			{
				using (DisposableCollection disposer = new DisposableCollection())
				{
					// The pen goes into the disposer so that it is released even if drawing
					// throws.
					Pen linePen = new Pen(mLineColor, mLineThickness);
					linePen.EndCap = LineCap.Round;
					disposer.Add(linePen);

					this.DrawLinePlot(p, linePen, mDiff.Data, mDiff.DataDefinition["DIFF"]);
				}
			}
			catch (Exception ex)
			{
				global::Tracing.ErrorTrace("SMAStudy.DrawChartPlot(), Exception during rendering: {0}", ex.ToString());
			}
			finally
			{
				p.Graphics.Restore(savedState);
			}
		}

		#endregion

		#region IDataProvider Implementation

		/// <summary>
		/// This Event indicates that new data has been added to the underlying data series.
		/// This will occur on initial plot of the data, when new updated data is received, and
		/// when a page is restored.
		/// </summary>
		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		/// <summary>
		/// Declares the names and types of the item fields in each data item object
		/// that comprises this dataseries.
		/// </summary>
		public DataDefinition DataDefinition
		{
			// The published fields are those of Difference, because mData holds
			// Difference.DiffValue items.
			get { return Difference.DataDef; }
		}

		public IDataSource Data
		{
			get { return mData; }
		}

		#endregion
	}

}
