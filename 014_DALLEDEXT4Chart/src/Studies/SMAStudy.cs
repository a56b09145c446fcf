/*
 * Overlays a moving average of bar prices on the price panel and also publishes the computed
 * series to other consumers. The properties hold the average type, price type, window length, bar
 * offset and line styling. Changing the type, price or window discards the current
 * BarMovingAverage and requests a recompute. OnUpdateStudy and OnRecomputeStudy build a
 * BarMovingAverage over the bar data provider and give it mData as its output series, which
 * painting, the summary, the time range and the IDataProvider members all read. Updates to mData
 * are raised again through DataSourceUpdated. Painting draws mMA.Data as one line or as rising and
 * falling colors, shifted by Offset bars.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.ComponentModel;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
	[Study("SMA", "Simple Moving Average (SMA)", StudyType.Overlay, StudyCategory.Overlay,
	   Description = "Plot of a moving average (mean) price of a future over a specified numbers of periods.",
	   Enabled = true)]
	[Configurable("Simple Moving Average", "Displays a simple moving average overlayed over the price bars.", UserDefaults = true)]
	[ChartTypeSupported(ChartType.Renko,true)]
	[ChartTypeSupported(ChartType.PointAndFigure,true)]
	class SMAStudy : Study, IConfigurable2, IConfigurable, IDataProvider
	{
        /// <summary>
        /// Average type passed to each new BarMovingAverage; this study starts with SMA.
        /// </summary>
        MAType mMAType = MAType.SMA;
        MAPriceType mPriceType = MAPriceType.Closing;
        /// <summary>
        /// Window length; it is also reported as PreceedingIntervals and shown in StudyName.
        /// </summary>
        int mPeriods = 10;
        /// <summary>
        /// Bar shift used only when drawing and when picking the summary value; changing it does
        /// not rebuild the computation.
        /// </summary>
        int mOffset = 0;
        Color mLineColor = Color.Blue;     		
        int mLineThickness = 1;

        /// <summary>
        /// Chooses between LineColor alone and the rising/falling pair; FilterProperty hides
        /// whichever colors the current mode does not use.
        /// </summary>
        [PropertyConfig("Color Mode", "How to apply color to the line plot.")]
        [DefaultValue(LineColorMode.SingleColor)]
        public LineColorMode LineColorMode { get; set; } = LineColorMode.SingleColor;

        [PropertyConfig("Rising Color", "Line color when the line is rising.")]
        [DefaultValue(typeof(Color), "Blue")]
        public Color RisingLineColor { get; set; } = Color.Blue;

        [PropertyConfig("Falling Color", "Line color when the line is falling.")]
        [DefaultValue(typeof(Color), "Red")]
        public Color FallingLineColor { get; set; } = Color.Red;

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display MA Value", "Display the moving average value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayMASummary { get; set; } = true;
        
        /// <summary>
        /// Current computation; null makes the next OnUpdateStudy build and fully compute a new one
        /// instead of updating incrementally.
        /// </summary>
        BarMovingAverage mMA = null;
		/// <summary>
		/// Output series given to every BarMovingAverage; it is never reassigned, so the handler
		/// attached in the constructor keeps working across rebuilds of mMA.
		/// </summary>
		DataSeries mData = new DataSeries();
		
        public SMAStudy( ChartPanel chart, BarInterval interval, MarketData.IMarket market, string restoreID )
			: base( chart, interval, market, restoreID, "SMA" ) 
		{
            // Every update of the series is raised again as this study's own DataSourceUpdated,
            // with the study as sender.
            mData.DataSourceUpdated += (object sender, DataSeriesUpdatedEventArgs e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Subscriber exceptions are caught and traced, so a failing listener does not propagate
        /// back into the series that raised the update.
        /// </summary>
        void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated.Invoke(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("SMAStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
		public BarInterval BarSize
		{
			get{ return BarInterval; }
			set{ BarInterval = value; }
		}
		
		[PropertyConfig ("Custom Label", "Custom label for this study.")]
        [DefaultValue("SMA")]
        [DefaultOverridable(false)]
		public string Label
		{
			get{ return CustomLabel; }
			set{
                // Only an empty string falls back to the default label; the result is then
                // reported through OnConfigChanged.
                if (value == String.Empty)
                {
                    value = "SMA";
                }
                CustomLabel = value;
				OnConfigChanged();
			}
		}
        
        [PropertyConfig("Moving Avg Type", "The type of moving average to compute.")]
        [UserLevel(ConfigUserLevel.NonUser)]
        [DefaultValue(MAType.SMA)]
        public MAType MAComputationType
        {
            get { return mMAType; }
            set
            {
                // Recomputes only on a real change; assigning the current type keeps the existing
                // computation.
                var recompute = (mMAType != value);
                mMAType = value;
                if (recompute)
                {
                    // Clearing mMA first means that if OnUpdateStudy runs next, it rebuilds with
                    // the new setting rather than updating the old object.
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
                var recompute = (mPriceType != value);
                mPriceType = value;
                if (recompute)
                {
                    mMA = null;
                    RecomputeStudy();
                }
            }
        }

        [PropertyConfig("Periods", "The number of periods to use in computing the moving average.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(10)]
        public int Periods
        {
            get
            {
                return mPeriods;
            }
            set
            {
                // Same change test as the other setters, but this one also calls OnConfigChanged,
                // which matters because StudyName includes the period count.
                var recompute = (mPeriods != value);
                mPeriods = value;
                if (recompute)
                {
                    mMA = null;
                    RecomputeStudy();
                }
                OnConfigChanged();
            }
        }

        [PropertyConfig("Offset",
           "The number bars to offset the study by (positve value shifts the moving average to the right, negative value shifts it to the left).", MinValue = -10000, MaxValue = 10000)]
        [DefaultValue(0)]
        public int Offset
        {
            get { return mOffset; }
            set { mOffset = value; }
        }

        [PropertyConfig("Line Color", "The color to the lines of this study.")]
        [DefaultValue(typeof(Color), "Blue")]
        public Color LineColor
		{
			get{ return mLineColor; }
			set{ mLineColor = value; }
		}
		
        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7)]
        [DefaultValue(1)]
        public int LineThickness
		{
			get{ return mLineThickness; }
			set{ mLineThickness = value; }
		}
		
		public override string Id
		{
			get{ return UniqueId.ToString(); }
		}
		
		public override string StudyName
		{
			// For example, label "SMA" with 10 periods gives "SMA(10)".
			get{ return string.Format("{0}({1})", Label, mPeriods); }
		}

		/// <summary>
		/// Builds the legend entry for the bar at the given time; DateTime.MaxValue asks for the
		/// latest value.
		/// </summary>
		protected override Summary GetSummary( DateTime time )
		{
            if (!DisplaySummary)
            {
                return Summary.Empty;
            }

            // With no computed values the entry shows only the name, without a price.
            if (mData.Count == 0)
			{ 
				return new Summary( SummaryIcon.Line, StudyName, LineColor );
			}

			BarMovingAverage.MAValue mav = null;
			
			// The MA point nearest to the requested time is then moved by Offset items so the
			// value matches the shifted line.
			if (time != DateTime.MaxValue) 
			{
				mav = mMA.Data.GetNearestItem( time ) as BarMovingAverage.MAValue;
				
				// A positive offset draws each value to the right, so the value shown at a bar
				// comes from an earlier one: with Offset 2 at bar 10, two GetPreceedingItem steps
				// land on bar 8's average.
				if (Offset > 0)
				{
					// The walk stops as soon as mav becomes null, meaning the shift ran past the
					// start of the series.
					for (int ii = 0; ii < Offset && mav != null; ii++)
					{
						mav = mMA.Data.GetPreceedingItem(mav.Time) as BarMovingAverage.MAValue;
					}
				}
				else if (Offset < 0)
				{
					// A negative offset walks forward instead; with Offset -3 the loop runs three
					// times.
					for (int ii = 0; ii > Offset && mav != null; ii--)
					{
						mav = mMA.Data.GetNextItem(mav.Time) as BarMovingAverage.MAValue;
					}
				}
			}
			else 
			{
				// The latest-value case takes the last item and applies no offset.
				mav = mMA.Data.GetLastItem() as BarMovingAverage.MAValue;
			}

            // A shift past either end of the series leaves no value, so only the name is shown.
            if (mav == null)
            {
                return new Summary(SummaryIcon.Line, StudyName, LineColor);
            }

            if (DisplayMASummary)
            {
                // The entry reads as the study name, two spaces, then the formatted average.
                String ma = GetFormattedPrice(mav.MA);
                return new Summary(SummaryIcon.Line, String.Format("{0}  {1}", StudyName, ma), LineColor);
            }
            else
                return new Summary(SummaryIcon.Line, String.Format("{0}", StudyName), LineColor);
        }
		
		public override StudyPosition DefaultPosition
		{
			get{ return StudyPosition.Overlay; }
		}
		
		public override IValueScale CreateValueScale()
		{
			// Always throws, because this study draws against the value scale of the panel it
			// overlays.
			throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
		}
		
		public override Range<double> GetScaleValueRange(TimeRange range)
		{
			// Returns an empty range, so this overlay adds no values of its own to the scale.
			return Range<double>.Empty;
			
		}
		
		/// <summary>
		/// While the MA series is empty but there are more bars than the window, the bar data's
		/// range is used; with 10 periods and 25 bars the bar range is returned, while 10 bars or
		/// fewer give the empty range.
		/// </summary>
		public override TimeRange GetTimeRange()
		{
			var range = mData.SeriesTimeRange;
			if (range.IsEmpty)
			{
				if (BarData.Count > mPeriods)
				{
					return BarData.SeriesTimeRange;
				}
			}
			return range;
		}
        
        /// <summary>
        /// Reports the window length as the preceding interval count, so it always follows Periods.
        /// </summary>
        public override int PreceedingIntervals
        {
            get
            {
                return Periods;
            }
        }
        
        /// <summary>
        /// Builds and fully computes a BarMovingAverage on first use or after a setter cleared mMA;
        /// otherwise extends the existing one through Update.
        /// </summary>
        protected override void OnUpdateStudy()
		{
			if (mMA == null)
			{	
				var dpbds = BarDataProvider;
				mMA = new BarMovingAverage(dpbds, mMAType, mPriceType, mPeriods, mData);
				mMA.ReCompute();
			}
			else
			{							
				mMA.Update();
			}
		}

		/// <summary>
		/// Always builds a fresh computation from the current type, price and window, replacing any
		/// previous one.
		/// </summary>
		protected override void OnRecomputeStudy()
		{				
			var dpbds = BarDataProvider;

			mMA = new BarMovingAverage(dpbds, mMAType, mPriceType, mPeriods, mData);
			mMA.ReCompute();
		}
		
		public override void Paint( PaintArgs p )
		{
			DrawChartPlot( p );
		}
		
		#region Resetting/Clearing study data.
		
		/// <summary>
		/// Clears only the shared output series; mMA is left in place.
		/// </summary>
		protected override void OnResetStudy()
		{
			mData.Clear();
		}
		
		#endregion Resetting/Clearing study data.

		#region IConfigurable Interface implementation

		public string ObjectName
		{
			get{ return StudyName; }
		}

		public string ObjectId
		{
			get{ return Id; }
		}
		
		public string Category
		{
			get{ return Panel.Category; }
		}
		
		public IConfigCategory ConfigCategory
		{
			// A new category object is created on every read, keyed by UniqueId and carrying the
			// current StudyName.
			get{ return new SimpleConfigCategory ( UniqueId, StudyName ); }
		}

        #endregion

        #region IConfigurable2 Interface Implementation

        /// <summary>
        /// Returns true to filter a property out: LineColor in any mode other than SingleColor, the
        /// rising and falling colors in any mode other than TwoColor; all other names go to the
        /// base rule.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            if (propertyname == "LineColor")
            {
                return LineColorMode != LineColorMode.SingleColor;
            }
            else if ((propertyname == "RisingLineColor") || (propertyname == "FallingLineColor"))
            {
                return LineColorMode != LineColorMode.TwoColor;
            }

            return IsPropertyFiltered(propertyname);
        }

        /// <summary>
        /// The MA value option is enabled only while the summary itself is displayed.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            if (propertyname == "DisplayMASummary")
            {
                return DisplaySummary;
            }
            return IsPropertyEnabled(propertyname);
        }
        #endregion
        
        void DrawChartPlot(PaintArgs p)
		{
			// A buffered paint starts from an empty hit cache, so hit areas from the previous
			// drawing do not remain.
			if (p.IsBuffered)
			{
				ClearHitCache();
			}
			
			// Nothing is drawn without a plot range or without computed MA points.
			if (p.PlotRange.IsEmpty || mMA == null || mMA.Data.Count == 0) return; 
				
			// The state is restored in finally, so changes made while drawing do not carry into
			// later painting, even when drawing throws.
			var graphicsState = p.Graphics.Save();
			try
			{
				using (new DisposableCollection())
				{
                    if (LineColorMode == LineColorMode.SingleColor)
                    { 
                        // Pens are added to p.GC rather than disposed in this method.
                        var pen = new Pen(LineColor, LineThickness);
                        pen.EndCap = LineCap.Round;
                        p.GC.Add(pen);
                        // Draws the "MA" column of mMA.Data shifted by mOffset bars.
                        this.DrawLinePlot(p, pen, mMA.Data, mMA.DataDefinition["MA"], mOffset);
                    }
                    else
                    {
                        var risingpen = new Pen(RisingLineColor, LineThickness);
                        risingpen.EndCap = LineCap.Round;
                        p.GC.Add(risingpen);

                        var fallingpen = new Pen(FallingLineColor, LineThickness);
                        fallingpen.EndCap = LineCap.Round;
                        p.GC.Add(fallingpen);

                        // Both pens are passed for the same MA column and offset, so the line
                        // takes the rising or falling color along its length.
                        this.DrawLinePlot(p, risingpen, fallingpen, mMA.Data, mMA.DataDefinition["MA"], mOffset);
                    }
				}
			}
			catch (Exception ex)
			{
				// Rendering errors are traced and swallowed, so they do not escape Paint.
				Tracing.ErrorTrace("SMAStudy.DrawChartPlot(), Exception during rendering: {0}", ex.ToString()) ;
			}
			finally
			{
				p.Graphics.Restore(graphicsState);
			}
		}

        #region IDataProvider Interface Implementation

        /// <summary>
        /// Raised from the mData update handler, with this study as sender.
        /// </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        public DataDefinition DataDefinition
        {
            // Read from a static member of BarMovingAverage, so every instance reports the same
            // definition.
            get { return BarMovingAverage.DataDef; }
        }
        #endregion
        
        #region IDataProvider Interface Implementation
        
        /// <summary>
        /// Exposes the shared output series rather than mMA.Data.
        /// </summary>
        public IDataSource Data
        {
            get { return mData; }
        }
		#endregion IDataProvider Interface Implementation
	}
}
