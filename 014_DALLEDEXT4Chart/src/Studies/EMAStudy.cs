namespace DALLEDEX.T4Chart.Studies 
{
	using System;
	using System.Drawing;
	using System.Drawing.Drawing2D;
	using System.ComponentModel;
	using Newtonsoft.Json;

	using DALLEDEX.T4Grid.Configuration;
	                                         
	using DALLEDEX.T4Chart.DataProvider;
	using DALLEDEX.T4Chart.Scales;

	using DALLEDEX.T4Chart.ChartData;
	using DALLEDEX.T4Chart.MarketData;
	using DALLEDEX.T4Chart.Studies.Computations;
	using DALLEDEX.T4Chart.Configuration;
	using DALLEDEX.T4Grid.Types;


	/// <summary>
	/// Class for Exponential Moving Average study.
	/// </summary>
	[Study("EMA", "Exponential Moving Average (EMA)", StudyType.Overlay, StudyCategory.Overlay, 
		Description = "Plot of a moving average price of a future over a specified number of periods with more weight applied to recent prices relative to older prices.", Enabled = true)]
	[Configurable("Exponential Moving Average", "Displays a exponential moving average overlayed over the price bars.", UserDefaults = true)]
	[ChartTypeSupported(ChartType.Renko, true)]
	[ChartTypeSupported(ChartType.PointAndFigure, true)]
	internal class EMAStudy : Study, IConfigurable2, IConfigurable, IDataProvider 
	{
		#region Variables

		MAType mMAType = MAType.EMA;
		MAPriceType mPriceType = MAPriceType.Closing;
		int mPeriods = 10;
		int mOffset = 0;

		Color mLineColor = Color.Orange;
		int mLineThickness = 1;

		BarMovingAverage mMA = null;
		DataSeries mData = new DataSeries();

		#endregion Variables

		#region Properties

		/// <summary>
		/// Gets or sets the color mode to use on bar data: SingleColor or TwoColor
		/// </summary>
		[PropertyConfig("Color Mode", "How to apply color to the line plot.")]		
		[DefaultValue(LineColorMode.SingleColor)]
		public LineColorMode LineColorMode { get; set; } = LineColorMode.SingleColor;
		
		/// <summary>
		/// Gets or sets the color to use for rising portions of line plot.
		/// </summary>
		[PropertyConfig("Rising Color", "Line color when the line is rising.")]
		[DefaultValue(typeof(Color), "Orange")]
		public Color RisingLineColor { get; set; } = Color.Orange;
		
		/// <summary>
		/// Gets or sets the color to use for falling portions of line plot.
		/// </summary>
		[PropertyConfig("Falling Color", "Line color when the line is falling.")]
		[DefaultValue(typeof(Color), "OrangeRed")]
		public Color FallingLineColor { get; set; } = Color.OrangeRed;

		/// <summary>
		/// Gets or sets a value indicating whether to display summary
		/// </summary>
		[PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.",
			CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool DisplaySummary { get; set; } = true;
		
		/// <summary>
		/// Gets or sets a value indicating whether to display summary values.
		/// </summary>
		[PropertyConfig("Display MA Value", "Display the moving average value.",
			CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool DisplayMASummary { get; set; } = true;

		#endregion Properties

		#region Ctor

		/// <summary>
		/// Initializes a new instance of the <see cref="EMAStudy"/> class.
		/// </summary>
		/// <param name="panel">Price panel to plot the study at.</param>
		/// <param name="interval"></param>
		/// <param name="market"></param>
		public EMAStudy(ChartPanel panel, BarInterval interval, IMarket market, string restoreID) : base(panel, interval, market, restoreID, "EMA") 
		{
			// Updates to the computed series are forwarded to this study's own subscribers as an
			// IDataProvider.
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

		public EMAStudy(BarDataSeries series) : base(series)
		{
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

		void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
		{
			// Make a copy because possible due to the async event being raised that handler could be set to null while we check for null.
			var handlers = DataSourceUpdated;
			if (handlers != null)
			{
				// A failing subscriber is traced and swallowed so it cannot break the computation
				// that raised the update.
				try
				{
					handlers(this, e);
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace("EMA.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
				}
			}
		}
		#endregion Ctor

		#region Configurable Properties

		/// <summary>
		/// Gets or sets the bar interval to use with this study (this is required to support this being set independent of the view's bar interval).
		/// </summary>
		[RequiresRole(UserRole.Standard)]
		[PropertyConfig("Bar Interval", "Bar size for this study.", Restorable=false)]
		[DefaultOverridable(false)]
		public BarInterval BarSize 
		{ 
			get { return BarInterval; }
			set { BarInterval = value; }
		}

		/// <summary>
		/// Gets or sets the custom label for this study.
		/// </summary>
		[PropertyConfig("Custom Label", "Custom label for this study.")]
		[DefaultValue("EMA")]
		[DefaultOverridable(false)]
		public string Label 
		{ 
			get { return CustomLabel; }
			// An empty label falls back to "EMA" so the study name never starts with nothing, e.g.
			// "(10)".
			set { if (value == string.Empty) value = "EMA"; CustomLabel = value; OnConfigChanged(); }
		}
		
		/// <summary>
		/// Gets or sets the type of moving average to compute.
		/// </summary>
		[PropertyConfig("Moving Avg Type", "The type of moving average to compute.")]
		[UserLevel(ConfigUserLevel.NonUser)]
		[DefaultValue(MAType.EMA)]
		public MAType MAComputationType 
		{
			get { return mMAType; }
			set 
			{
				bool dirty = mMAType != value;
				mMAType = value;
				if (dirty)
				{
					// Dropping the calculation forces the next update to build a new one with the
					// new type; reusing it would keep computing with the old settings.
					mMA = null;
					RecomputeStudy(); 
				}
			}
		}

		/// <summary>
		/// Gets or sets the type of price to compute this study off of.
		/// </summary>
		[PropertyConfig("Price Type", "The price to use in computing the exponential moving average [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].")]
		[DefaultValue(MAPriceType.Closing)]
		public MAPriceType PriceType 
		{
			get { return mPriceType; }
			set 
            {
                bool dirty = mPriceType != value;
				mPriceType = value;
                if (dirty)
                {
					// The calculation captures the price type when built, so it must be rebuilt
					// for a change to take effect.
					mMA = null;
					RecomputeStudy(); 
                }
			}
		}
		
		/// <summary>
		/// Gets or sets the number of periods to compute this study off of.
		/// </summary>
		[PropertyConfig("Periods", "The number of periods to use in computing the moving average.", MinValue=1, MaxValue=10000)]
		[DefaultValue(10)]
		public int Periods 
		{
			get { return mPeriods; }
			set 
			{
				bool dirty = mPeriods != value;
				mPeriods = value;
				if (dirty)
				{
					// The period count is fixed into the calculation at construction, so a change
					// needs a new instance and a full recompute.
					mMA = null;
					RecomputeStudy(); 
				}
				// Raised even when the value is unchanged, since the study name shown in the
				// configuration includes the period count.
				OnConfigChanged();
			}
		}
		
		/// <summary>
		/// Gets or sets the offset of this study off of.
		/// </summary>
		[PropertyConfig("Offset", "The number bars to offset the study by (positve value shifts the moving average to the right, negative value shifts it to the left).", MinValue=-10000, MaxValue=10000)]
		[DefaultValue(0)]
		public int Offset
		{
			get { return mOffset; }
			// The offset is only applied when drawing, so changing it needs no recompute.
			set { mOffset = value; }
		}
		
		/// <summary>
		/// Gets or sets the line color.
		/// </summary>
		[PropertyConfig("Line Color", "The color to the lines of this study.")]
		[DefaultValue(typeof(Color), "Orange")]
		public Color LineColor 
		{ 
			get { return mLineColor; } 
			set { mLineColor = value; }
		}
				
		/// <summary>
		/// Gets or sets the line thickness.
		/// </summary>
		[PropertyConfig("Line Thickness", "The thickness of the line.", MinValue=0, MaxValue=7)]
		[DefaultValue(1)]
		public int LineThickness 
		{ 
			get { return mLineThickness; }
			set { mLineThickness = value; }
		}

		#endregion Configurable Properties

		#region Study Overrides


		/// <summary>
		/// Gets the unique identifier for this Study instance.
		/// </summary>
		public override string Id 
		{ 
			get { return UniqueId.ToString(); } 
		}

		/// <summary>
		/// Gets the name for the study.
		/// </summary>
		public override string StudyName 
		{ 
			// Use the label which could well be customized.
			get { return string.Format("{0}({1})", Label, mPeriods); } 
		}

		/// <summary>
		/// Get the summary for this study as of the specified time.
		/// </summary>
		/// <param name="time">Time to retrieve study summary for.</param>
		/// <returns></returns>
		protected override Summary GetSummary(DateTime time)
		{
			if (DisplaySummary == false) return Summary.Empty;

			// With no computed values yet, the summary still shows the name and colour but no
			// price, so the panel never indexes an empty series.
			if (mMA == null || mMA.Data.Count == 0) return new Summary(SummaryIcon.Line, StudyName, LineColor);

			BarMovingAverage.MAValue maValue = null;
			// DateTime.MaxValue stands for "now": the last computed value is shown rather than the
			// nearest to a time.
			if (time != DateTime.MaxValue)
				maValue = mMA.Data.GetNearestItem(time) as BarMovingAverage.MAValue;
			else
				maValue = mMA.Data.GetLastItem() as BarMovingAverage.MAValue;

			if (DisplayMASummary == true)
			{
				// Format the price //
				string maPrice = GetFormattedPrice(maValue.MA);

				return new Summary(SummaryIcon.Line, string.Format("{0}  {1}", StudyName, maPrice), LineColor);
			}
			else
				return new Summary(SummaryIcon.Line, string.Format("{0}", StudyName), LineColor);
		}

		/// <summary>
		/// Gets the default study position for this study.
		/// </summary>
		public override StudyPosition DefaultPosition 
		{
			get { return StudyPosition.Overlay; }
		}

		/// <summary>
		/// This method is not supported for overlay studies.
		/// </summary>
		public override IValueScale CreateValueScale() 
		{
			// Overlays are drawn on the price panel's scale, so this study never owns a value
			// scale.
			throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
		}

		/// <summary>
		/// Gets the value range for this study.
		/// </summary>
		public override Range<double> GetScaleValueRange(TimeRange range) 
		{
			// An empty range keeps this overlay from affecting the price scale.
			return default(Range<double>);
		}

		/// <summary>
		/// Gets the time range for which this study is plotted.
		/// </summary>
		public override TimeRange GetTimeRange() 
		{
			TimeRange tr = mData.SeriesTimeRange; 
			if (tr.IsEmpty == true)
			{
				// Before any values exist, the bar series range is reported once there are more
				// bars than periods, e.g. 11 bars for 10 periods.
				if (BarData.Count > mPeriods) return BarData.SeriesTimeRange;
			}
			return tr;
		}

		/// <summary>
		/// Gets the number of bars required to render this study for the entire time range.
		/// </summary>
		public override int PreceedingIntervals 
		{ 
			// The average needs this many earlier bars to produce its first value over the visible
			// range.
			get { return Periods; }
		}		

		/// <summary>
		/// This method is called when the underlying bar data has changed (new bars).
		/// </summary>
		protected override void OnUpdateStudy() 
		{
			// The first update after a settings change or on a new study builds the calculation
			// and computes every value; later updates only extend it.
			if (mMA == null) 
			{
				// Create calculation //
				BarDataProvider bdp = BarDataProvider;
				mMA = new BarMovingAverage(bdp, mMAType, mPriceType, mPeriods, mData);
				// Compute all values //
				mMA.ReCompute();
			}
			else
				mMA.Update();
		}

		/// <summary>
		/// This method is called when it is determined the study has to be completely recalculated.
		/// </summary>
		protected override void OnRecomputeStudy() 
		{
			// Create calculation //
			BarDataProvider bdp = BarDataProvider;
			// A full recompute always replaces the calculation so the current type, price type and
			// periods are used.
			mMA = new BarMovingAverage(bdp, mMAType, mPriceType, mPeriods, mData);
			// Compute all values //
			mMA.ReCompute();
		}

		public override void Paint(PaintArgs p)
		{
			DrawChartPlot(p);
		}

		/// <summary>
		/// This method is called when the study is going to be reset.
		/// </summary>
		protected override void OnResetStudy() 
		{ 
			// The computed series is cleared as well as the calculation, so the plot and summary
			// show nothing until the next update.
			if (mMA != null) mMA.Reset();
			mData.Clear();
		}

		#endregion Study Overrides

		#region IConfigurable Members

		/// <summary>
		/// Gets the name of this indicator.
		/// </summary>
		public string ObjectName { get { return StudyName; } }
		/// <summary>
		/// Gets the unique Id for this indicator instance.
		/// </summary>
		public string ObjectId { get { return Id; } }
		/// <summary>
		/// Gets the category this indicator belongs to.
		/// </summary>
		public string Category 
		{ 
			get { return Panel.Category; } 
		}

		/// <summary>
		/// Gets the config category whos properties and values are used for configuring the study (see ConfigAttribute on properties of this study).
		/// </summary>
		public IConfigCategory ConfigCategory 
		{
			get 
			{
                // A new category is built on every read, keyed by the unique id and the current
                // study name.
                var config = new SimpleConfigCategory(UniqueId, StudyName);
				return config;
			}
		}

		/// <summary>
		/// Filter the plot color so it doesn't show up in the config next to its mode
		/// </summary>
		public bool FilterProperty(string propertyname)
		{
			// Each filter returns true to hide the property: the single colour is hidden in
			// two-colour mode, the rising and falling colours otherwise.
			if (propertyname == "LineColor")
				return LineColorMode != LineColorMode.SingleColor;

			if ((propertyname == "RisingLineColor") || (propertyname == "FallingLineColor"))
				return LineColorMode != LineColorMode.TwoColor;

			return IsPropertyFiltered(propertyname);
		}

		public bool IsEnabled(string propertyname)
		{
			// The value option is only editable while the summary itself is shown.
			if (propertyname == "DisplayMASummary")  return DisplaySummary;

			return IsPropertyEnabled(propertyname);
		}

		#endregion IConfigurable Members

		/// <summary>
		/// Gets the series holding the computed values.
		/// </summary>
		public DataSeries DataSeries
		{
			get { return mData; }
		}

		private void DrawChartPlot(PaintArgs p)
		{
			// A buffered paint redraws everything, so old hit areas are dropped before the line is
			// drawn again.
			if (p.IsBuffered)
				ClearHitCache();

			// Nothing is drawn until the calculation exists and holds values, or when there is no
			// plot area.
			if (p.PlotRange.IsEmpty || (mMA == null) || mMA.Data.Count == 0) 
				return;

			// The graphics state is saved so any change made while drawing is undone in the
			// finally block, even if drawing throws.
			GraphicsState gState = p.Graphics.Save();

			try
			{
				using (new DisposableCollection()) 
				{
					// Single color plot
					if (LineColorMode == LineColorMode.SingleColor)
					{
						Pen p1 = new Pen(LineColor, (float)LineThickness);
						p1.EndCap = LineCap.Round;
						// Pens are handed to the paint arguments' collection to be disposed with
						// them.
						p.GC.Add(p1);

						// The offset shifts the plotted line by whole bars, positive to the right
						// and negative to the left.
						this.DrawLinePlot(p, p1, mMA.Data, mMA.DataDefinition["MA"], mOffset);
					}
					// Color the line based on its movement either up or down
					else
					{
						Pen p1 = new Pen(RisingLineColor, (float)LineThickness);
						p1.EndCap = LineCap.Round;
						p.GC.Add(p1);

						Pen p2 = new Pen(FallingLineColor, (float)LineThickness);
						p2.EndCap = LineCap.Round;
						p.GC.Add(p2);

						// The rising pen is used where the average goes up and the falling pen
						// where it goes down.
						this.DrawLinePlot(p, p1, p2, mMA.Data, mMA.DataDefinition["MA"], mOffset);
					}

				}
			}
			catch (Exception e)
			{
				// A render failure is traced and ignored so one study cannot stop the rest of the
				// chart painting.
				Tracing.ErrorTrace("EMAStudy.DrawChartPlot(), Render failed. {0}", e);
			}
			finally
			{
				p.Graphics.Restore(gState);
			}
		}

		#region IDataProvider Members

		/// <summary>
		/// This event is raised when ever a new value is computed.
		/// </summary>
		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		/// <summary>
		/// Get access to data.
		/// </summary>
		public DataDefinition DataDefinition
		{
			get { return BarMovingAverage.DataDef; }
		}

		public IDataSource Data
		{
			get { return mData; }
		}

		#endregion
	}
}
