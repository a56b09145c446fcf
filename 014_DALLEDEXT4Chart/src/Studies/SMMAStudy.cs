/*
 * Overlays a smoothed moving average of bar prices on the price panel and publishes the computed
 * series to other consumers. The same BarMovingAverage computation is used, but it starts with the
 * SMMA type and violet and orange default colors. Changing the type, price source or window drops
 * the current computation and requests a recompute. OnUpdateStudy and OnRecomputeStudy create the
 * computation over the bar data provider with mData as its output series. The legend, the time
 * range and the IDataProvider members read mData. Updates to mData are raised again as
 * DataSourceUpdated, and painting draws mMA.Data shifted by Offset bars.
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
	[Study("SMMA", "Smoothed Moving Average (SMMA)", StudyType.Overlay, StudyCategory.Overlay,
	   Description = "Plot of a smoothed moving average price of a future over a specified numbers of periods.",
	   Enabled = true)]
	[Configurable("Smoothed Moving Average", "Displays a smoothed moving average overlayed over the price bars.", UserDefaults = true)]
	[ChartTypeSupported(ChartType.Renko,true)]
	[ChartTypeSupported(ChartType.PointAndFigure,true)]
	class SMMAStudy : Study, IConfigurable2, IConfigurable, IDataProvider
	{
        /// <summary>
        /// Average type for each new BarMovingAverage; SMMA unless reconfigured.
        /// </summary>
        MAType mMAType = MAType.SMMA;
        MAPriceType mPriceType = MAPriceType.Closing;
        /// <summary>
        /// Window length, also used for PreceedingIntervals, the name and the time range fallback.
        /// </summary>
        int mPeriods = 10;
        /// <summary>
        /// Bar shift passed to the line drawing; setting it triggers no recompute.
        /// </summary>
        int mOffset = 0;
        Color mLineColor = Color.BlueViolet;   
        int mLineThickness = 1;

        /// <summary>
        /// Selects the single LineColor or the rising/falling pair; FilterProperty hides whichever
        /// colors the current mode does not use.
        /// </summary>
        [PropertyConfig("Color Mode", "How to apply color to the line plot.")]
        [DefaultValue(LineColorMode.SingleColor)]
        public LineColorMode LineColorMode { get; set; } = LineColorMode.SingleColor;

        [PropertyConfig("Rising Color", "Line color when the line is rising.")]
        [DefaultValue(typeof(Color), "BlueViolet")]
        public Color RisingLineColor { get; set; } = Color.BlueViolet;

        [PropertyConfig("Falling Color", "Line color when the line is falling.")]
        [DefaultValue(typeof(Color), "DarkOrange")]
        public Color FallingLineColor { get; set; } = Color.DarkOrange;

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display MA Value", "Display the moving average value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayMASummary { get; set; } = true;
                       
        /// <summary>
        /// Null means the next OnUpdateStudy must create and fully compute a new average instead of
        /// calling Update.
        /// </summary>
        BarMovingAverage mMA = null;
		/// <summary>
		/// Output series handed to every BarMovingAverage; the field is never reassigned, so the
		/// constructor's subscription survives each rebuild of mMA.
		/// </summary>
		DataSeries mData = new DataSeries();
		
        public SMMAStudy( ChartPanel chart, BarInterval interval, MarketData.IMarket market, string restoreID )
			: base( chart, interval, market, restoreID, "SMMA" ) 
		{
            // Each series update is passed on as this study's DataSourceUpdated, with the study as
            // sender.
            mData.DataSourceUpdated += (object sender, DataSeriesUpdatedEventArgs e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Listener exceptions are logged and kept from reaching the series that raised the update.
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
                    Tracing.ErrorTrace("SMMAStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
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
        [DefaultValue("SMMA")]
        [DefaultOverridable(false)]
		public string Label
		{
			get{ return CustomLabel; }
			set{
                // An empty label falls back to "SMMA"; after the assignment, OnConfigChanged
                // reports the change.
                if (value == String.Empty)
                {
                    value = "SMMA";
                }
                CustomLabel = value;
				OnConfigChanged();
			}
		}
        
        [PropertyConfig("Moving Avg Type", "The type of moving average to compute.")]
        [DefaultValue(MAType.SMMA)]
        public MAType MAComputationType
        {
            get { return mMAType; }
            set
            {
                // Only a different value rebuilds; assigning the current type leaves the
                // computation untouched.
                var recompute = (mMAType != value);
                mMAType = value;
                if (recompute)
                {
                    // Nulling mMA before the recompute request makes a following OnUpdateStudy
                    // create a new average instead of updating the old one.
                    mMA = null;
                    RecomputeStudy();
                }
            }
        }

        [PropertyConfig("Price Type", "The price to use in computing the simple moving average [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].")]
        [UserLevel(ConfigUserLevel.NonUser)]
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
                // Rebuilds on change like the other setters, and always calls OnConfigChanged,
                // since the period count appears in StudyName.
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
        [DefaultValue(typeof(Color), "BlueViolet")]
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
			// Label "SMMA" with 20 periods gives "SMMA(20)".
			get{ return string.Format("{0}({1})", Label, mPeriods); }
		}

		/// <summary>
		/// Builds the legend entry for the given time; DateTime.MaxValue requests the most recent
		/// value.
		/// </summary>
		protected override Summary GetSummary( DateTime time )
		{
            if (!DisplaySummary)
            {
                return Summary.Empty;
            }

            // Before any value is computed, the entry carries only the study name.
            if (mData.Count == 0)
			{ 
				return new Summary( SummaryIcon.Line, StudyName, LineColor );
			}

			BarMovingAverage.MAValue mav = null;
			
			// The nearest MA point to the requested time supplies the value; DateTime.MaxValue
			// instead takes the last point.
			if (time != DateTime.MaxValue) 
			{
				mav = mMA.Data.GetNearestItem( time ) as BarMovingAverage.MAValue;
			}
			else 
			{
				mav = mMA.Data.GetLastItem() as BarMovingAverage.MAValue;
			}

            if (DisplayMASummary)
            {
                // Shown as the study name, two spaces and the average formatted as a price.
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
			// Always throws, because this overlay draws against the scale of the panel it sits on.
			throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
		}
		
		public override Range<double> GetScaleValueRange(TimeRange range)
		{
			// An empty range means this study adds nothing to the value scale.
			return Range<double>.Empty;
			
		}
		
		/// <summary>
		/// Uses the bar data's range while no MA values exist but the bar count exceeds the window:
		/// 10 periods and 11 bars give the bar range, 10 bars give the empty range.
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
        /// The preceding interval count always equals Periods.
        /// </summary>
        public override int PreceedingIntervals
        {
            get
            {
                return Periods;
            }
        }
        
        /// <summary>
        /// On first use, or after a setter cleared mMA, a full computation is built; otherwise the
        /// existing one is extended through Update.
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
		/// Replaces any existing computation with a new one built from the current settings and
		/// computes it fully.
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
		/// Empties the output series but keeps mMA.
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
			// Each read creates a new category from UniqueId and the current StudyName.
			get{ return new SimpleConfigCategory ( UniqueId, StudyName ); }
		}
        #endregion

        #region IConfigurable2 Interface Implementation

        /// <summary>
        /// A true result filters the property out: LineColor outside SingleColor mode, the rising
        /// and falling colors outside TwoColor mode; other names follow the base rule.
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
        /// DisplayMASummary can be edited only while DisplaySummary is on.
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
			// Buffered paints clear old hit areas before drawing again.
			if (p.IsBuffered)
			{
				ClearHitCache();
			}
			
			// Returns without drawing when there is no plot range or no computed point.
			if (p.PlotRange.IsEmpty || mMA == null || mMA.Data.Count == 0) return; 
				
			// Restoring this state in finally keeps drawing changes from leaking into later
			// painting, even when an exception occurs.
			var graphicsState = p.Graphics.Save();
			try
			{
				using (new DisposableCollection())
				{
                    if (LineColorMode == LineColorMode.SingleColor)
                    {
                        // Pens go into p.GC instead of being disposed in this method.
                        var pen = new Pen(LineColor, LineThickness);
                        pen.EndCap = LineCap.Round;
                        p.GC.Add(pen);
                        // Draws the "MA" column of mMA.Data, shifted by mOffset bars.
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

                        // The rising and falling pens are passed together, so the line's color
                        // follows its direction.
                        this.DrawLinePlot(p, risingpen, fallingpen, mMA.Data, mMA.DataDefinition["MA"], mOffset);
                    }
				}
			}
			catch (Exception ex)
			{
				// Drawing failures are logged and not rethrown from Paint.
				Tracing.ErrorTrace("SMMAStudy.DrawChartPlot(), Exception during rendering: {0}", ex.ToString()) ;
			}
			finally
			{
				p.Graphics.Restore(graphicsState);
			}
		}

        #region IDataProvider Interface Implementation

        /// <summary>
        /// Raised from the mData update handler, with the study as sender.
        /// </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        public DataDefinition DataDefinition
        {
            // Taken from a static member of BarMovingAverage, so it is the same for every
            // instance.
            get { return BarMovingAverage.DataDef; }
        }
        #endregion
        
         #region IDataProvider Interface Implementation
        
        /// <summary>
        /// Returns the shared output series, not mMA.Data.
        /// </summary>
        public IDataSource Data
        {
            get { return mData; }
        }
        #endregion IDataProvider Interface Implementation
    }
}
