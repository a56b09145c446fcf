/*
 * Wraps an RSI computation as a chart study drawn in its own panel on a fixed 0 to 100 scale. A
 * BarRSI is built from the bar data provider, the period count and the shared series mData. It is
 * created and fully computed on the first update, then only updated on later updates, and replaced
 * on each recompute. Every change to mData is re-raised through DataSourceUpdated, so mData is
 * also what other consumers read through the IDataProvider members. Painting passes the series to
 * DrawWavePlot with a 50 midline and the configured overbought and oversold levels. GetSummary
 * reads either the RSIValue nearest a time or the last one.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.ComponentModel;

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
	/// This plot illustrates how strongly a future price is moving in its current direction, and which direction that might be.
	/// </summary>
	[Study("RSI", "Relative Strength Index (RSI)", StudyType.Indicator, StudyCategory.Oscillator, Enabled=true,
		Description="Shows how strongly a future price is moving in its current direction.")]      
	[Configurable("RSI", "Relative Strength Index (RSI).", UserDefaults=true)]
	[ChartTypeSupported(ChartType.Renko, true)]
	[ChartTypeSupported(ChartType.PointAndFigure, true)]
	[SupportsPiggyback("PiggybackMA")]
	internal class RSIStudy : Study, IConfigurable2, IConfigurable, IDataProvider
	{
		/// <summary>
		/// When false, GetSummary returns Summary.Empty and IsEnabled reports DisplayRSISummary as
		/// disabled.
		/// </summary>
		[PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool DisplaySummary { get; set; }= true;

		/// <summary>
		/// When false, the summary still shows the study name and colour but omits the numeric RSI
		/// value.
		/// </summary>
		[PropertyConfig("Display RSI Value", "Display the RSI value.", CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool DisplayRSISummary { get; set; } = true;

		private const string DefaultLabel = "RSI";

		private Color mLineColor = Color.DarkBlue;
		private int mLineThickness = 1;
		private Color mFillColor = Color.LightBlue;
		private Color mScaleColor = Color.Black;
		private int mPeriods = 14;
		private int mOverboughtLevel = 70;
		private int mOversoldLevel = 30;

		/// <summary>
		/// Stays null until the first OnUpdateStudy and is replaced by every OnRecomputeStudy.
		/// </summary>
		private BarRSI mRSI = null;

		/// <summary>
		/// The one series that is computed, painted, summarised and exposed as Data; it is created
		/// once, so subscribers to its events keep the same instance across recomputes.
		/// </summary>
		private DataSeries mData = new DataSeries();
		
		public RSIStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
			: base(chart, interval, market, restoreID, DefaultLabel)
		{
			// Forwards every series change as this study's own event, with the study rather than
			// the series as sender.
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}
		
		/// <summary>
		/// Exceptions from subscribers are traced and swallowed, so a failing handler cannot abort
		/// the series update that raised the event.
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
					Tracing.ErrorTrace("RSIStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
				}
			}
		}

		#region    Configuration

		[RequiresRole(UserRole.Standard)]
		[PropertyConfig("Bar Interval", "Bar size for this study.", 0, Restorable=false)]
		[DefaultOverridable(false)]
		public BarInterval BarSize { get { return BarInterval; } set { BarInterval = value; } }

		[PropertyConfig("Custom Label", "Custom label for this study.", 0)]
		[DefaultValue(DefaultLabel)]
		[DefaultOverridable(false)]
		public string Label
		{
			get { return CustomLabel; }
			// Only an empty string is replaced by DefaultLabel; any other value, null included, is
			// stored as given before listeners are told of the change.
			set
			{
				// If nothing set, use default
				if (value == string.Empty)
					value = DefaultLabel;

				CustomLabel = value;
				OnConfigChanged();
			}
		}

		[PropertyConfig("Periods", "The number of periods to compute the RSI over.", 0, MinValue=1, MaxValue=500)]
		[DefaultValue(14)]
		public int Periods
		{
			get { return mPeriods; }
			set
			{
				// Only an actual change rebuilds the computation, because OnRecomputeStudy creates
				// a new BarRSI with the new period; OnConfigChanged is raised either way.
				bool recompute = mPeriods != value;
				mPeriods = value;
				if (recompute)
					RecomputeStudy();
				OnConfigChanged();
			}
		}

		[PropertyConfig("Overbought Level", "The level at which to draw the overbought indicator.", 0, MinValue=50, MaxValue=100)]
		[DefaultValue(70)]
		public int OverboughtLevel
		{
			get { return mOverboughtLevel; }
			// Only stored; DrawChartPlot reads the level at the next paint, so no recompute is
			// needed.
			set { mOverboughtLevel = value; }
		}

		[PropertyConfig("Oversold Level", "The level at which to draw the oversold indicator.", 0, MinValue=0, MaxValue=50)]
		[DefaultValue(30)]
		public int OversoldLevel
		{
			get { return mOversoldLevel; }
			// Only stored and read at the next paint, like OverboughtLevel.
			set { mOversoldLevel = value; }
		}

		[PropertyConfig("Line Color", "The color to draw the RSI line.", 0)]
		[DefaultValue(typeof(Color), "DarkBlue")]
		public Color LineColor
		{
			get { return mLineColor; }
			set { mLineColor = value; }
		}

		[PropertyConfig("Line Thickness", "The thickness of the line.", 0, MinValue=0, MaxValue=7)]
		[DefaultValue(1)]
		public int LineThickness
		{
			get { return mLineThickness; }
			set { mLineThickness = value; }
		}

		[PropertyConfig("Fill Color", "The color to fill overbought/oversold regions.", 0)]
		[DefaultValue(typeof(Color), "LightBlue")]
		public Color FillColor
		{
			get { return mFillColor; }
			set { mFillColor = value; }
		}

		[PropertyConfig("Scale Color", "The color to draw the overbought/oversold lines.", 0)]
		[DefaultValue(typeof(Color), "Black")]
		public Color ScaleColor
		{
			get { return mScaleColor; }
			set { mScaleColor = value; }
		}

		public override string Id { get { return UniqueId.ToString(); } }

		/// <summary>
		/// For example, label "RSI" with 14 periods gives "RSI(14)".
		/// </summary>
		public override string StudyName { get { return string.Format("{0}({1})", Label, mPeriods); } }

		#endregion // Configuration

		#region    Summary Info

		protected override Summary GetSummary(DateTime time)
		{
			if (!DisplaySummary)
				return Summary.Empty;

			// With no data yet, or with the value hidden, the summary falls back to name and
			// colour only.
			if ((mData.Count == 0) || !DisplayRSISummary)
				return new Summary(SummaryIcon.Area, StudyName, LineColor);

			BarRSI.RSIValue val = null;
			// DateTime.MaxValue selects the newest value instead of a nearest-time lookup.
			if (time != DateTime.MaxValue)
			{
				val = mData.GetNearestItem(time) as BarRSI.RSIValue;
			}
			else
			{
				val = mData[mData.Count-1] as BarRSI.RSIValue;
			}
			// For example, an RSI of 63.274 shows as "RSI(14)  63.27".
			return new Summary(SummaryIcon.Area, string.Format("{0}  {1:N2}", StudyName, val.RSI), LineColor);
		}

		#endregion // Summary Info


		#region    Placement

		/// <summary>Study preferred position.</summary>
		public override StudyPosition DefaultPosition { get { return StudyPosition.Separate; } }


		/// <summary>Create a value scale for this study.</summary>
		/// <returns>The new scale.</returns>
		public override IValueScale CreateValueScale()
		{
			ValueScaleOptions options = new ValueScaleOptions();
			options.BehaviorOptions |= ScaleBehavior.ScaleTight;
			ValueScale scale = new ValueScale(Panel, options);
			return scale;
		}


		/// <summary>Get the vertical range of values for the given time range.</summary>
		/// <param name="range">The range of times to get data from.</param>
		/// <returns>The range of values found within the specified time range.</returns>
		public override Range<double> GetScaleValueRange(TimeRange range)
		{
			// RSI values lie between 0 and 100, so the range is fixed whatever times are shown.
			return new Range<double>(0, 100);
		}


		public override TimeRange GetTimeRange()
		{
			return mData.SeriesTimeRange;
		}


		public override int PreceedingIntervals { get { return 0; } }

		#endregion // Placement


		#region   Computation

		/// <summary>
		/// The first update builds the computation and runs it in full; later updates only call
		/// Update on the existing instance.
		/// </summary>
		protected override void OnUpdateStudy()
		{
			if (mRSI == null)
			{
				BarDataProvider provider = BarDataProvider;
				mRSI = new BarRSI(provider, mPeriods, mData);
				mRSI.ReCompute();
			}
			else
				mRSI.Update();
		}


		/// <summary>
		/// Always discards the old BarRSI, so a changed Periods takes effect.
		/// </summary>
		protected override void OnRecomputeStudy()
		{
			BarDataProvider provider = BarDataProvider;
			mRSI = new BarRSI(provider, mPeriods, mData);
			mRSI.ReCompute();
		}

		#endregion // Computation


		#region    Paint

		public override void Paint(PaintArgs p)
		{
			DrawChartPlot(p);
		}

		/// <summary>
		/// Clears the values but keeps mRSI, so the next OnUpdateStudy calls Update on the existing
		/// instance rather than ReCompute.
		/// </summary>
		protected override void OnResetStudy()
		{
			mData.Clear();
		}

		#endregion // Paint

		public string ObjectName { get { return StudyName; } }

		public string ObjectId { get { return Id; } }

		public string Category { get { return Panel.Category; } }

		public IConfigCategory ConfigCategory { get {return Panel.ConfigCategory;} }

		public bool FilterProperty(string propertyname)
		{
			return IsPropertyFiltered(propertyname);
		}

		/// <summary>
		/// The summary-value option can only be toggled while the summary itself is shown; every
		/// other property defers to the base rule.
		/// </summary>
		public bool IsEnabled(string propertyname)
		{
			//  The summary value is only available while the summary is displayed.
			if (propertyname == "DisplayRSISummary")
				return DisplaySummary;
			return IsPropertyEnabled(propertyname);
		}

		#region    Draw Methods

		private void DrawChartPlot(PaintArgs p)
		{
			if (p.IsBuffered)
				ClearHitCache();		// If we are buffering, the time scale may have been recomputed, so we need to flush our library of point locations.

			// A line needs at least two points, so with fewer than two values nothing is drawn.
			if (p.PlotRange.IsEmpty || (mData.Count < 2))
				return;

			// Graphics settings changed by the plot are undone in the finally block, even when
			// drawing throws.
			GraphicsState state = p.Graphics.Save();
			try
			{
				// The pens and brush added below are disposed when this block ends.
				using (DisposableCollection disposables = new DisposableCollection())
				{
					Pen linePen = new Pen(mLineColor, mLineThickness);
					linePen.EndCap = LineCap.Round;
					disposables.Add(linePen);

					Pen scalePen = new Pen(mScaleColor);
					scalePen.DashStyle = DashStyle.Dash;
					disposables.Add(scalePen);

					Pen scaleLine = new Pen(mScaleColor);
					disposables.Add(scaleLine);

					Brush fillBrush = new SolidBrush(mFillColor);
					disposables.Add(fillBrush);

					// The 50 midline and the two levels are passed as doubles to DrawWavePlot.
					double midLevel = 50.0f;
					double highLevel = mOverboughtLevel;
					double lowLevel = mOversoldLevel;

					// DataDefinition["RSI"] selects the series field that DrawWavePlot plots.
					this.DrawWavePlot(p, linePen, scaleLine, scalePen, fillBrush, mData, DataDefinition["RSI"], midLevel, highLevel, lowLevel);
				}
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("RSIStudy.DrawChartPlot(), Painting error. {0}", e.ToString());
			}
			finally
			{
				p.Graphics.Restore(state);
			}
		}

		#endregion // Draw Methods


		#region    DataProvider Members

		/// <summary>Notifies others of a change in the data source.</summary>
		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		/// <summary>Gets the data definition that describes the data provided by this data provider.</summary>
		public DataDefinition DataDefinition { get { return BarRSI.DataDef; } }

		/// <summary>Gets the individual subscription data source object that will provide the data.</summary>
		public IDataSource Data { get { return mData; } }

		#endregion // DataProvider Members
	}
}
