/*
 * Draws a Hull-type moving average as a line over the price bars and offers the computed series to
 * other consumers through IDataProvider. Changing the average type, price type or period count
 * through their properties discards the BarMovingAverage and calls RecomputeStudy, which builds a
 * new one over the bar data provider writing into the shared mData series. OnUpdateStudy builds
 * that computation on first use and otherwise extends it incrementally. Each change to mData is
 * relayed as this study's DataSourceUpdated event. Paint draws the "MA" field shifted by Offset,
 * in one colour or in rising/falling colours.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Xml;

using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
	/// <summary>
	/// Hull MA
	/// </summary>
	[Study( "HMA", "Hull Moving Average (HMA)", StudyType.Overlay, StudyCategory.Overlay, Description = "Plot of a moving average price of a future over a specified numbers of periods.", Enabled = true )]
	[ChartTypeSupported( ChartType.Renko, true )]
	[ChartTypeSupported( ChartType.PointAndFigure, true )]
	[Configurable( "Hull Moving Average", "Displays a Hull moving average overlayed over the price bars.", UserDefaults = true )]
	class HMAStudy : Study, IConfigurable2, IConfigurable, IDataProvider
	{
		#region Private attributes

		/// <summary>
		/// Decides which pens DrawChartPlot builds; FilterProperty hides whichever colour
		/// properties do not apply to the current mode.
		/// </summary>
		[PropertyConfig( "Color Mode", "How to apply color to the line plot." )]
		[DefaultValue( LineColorMode.SingleColor )]
		public LineColorMode LineColorMode { get; set; } = LineColorMode.SingleColor;

		[PropertyConfig( "Rising Color", "Line color when the line is rising." )]
		[DefaultValue( typeof( Color ), nameof( Color.MediumPurple ) )]
		public Color RisingLineColor { get; set; } = Color.MediumPurple;

		[PropertyConfig( "Falling Color", "Line color when the line is falling." )]
		[DefaultValue( typeof( Color ), nameof( Color.OrangeRed ) )]
		public Color FallingLineColor { get; set; } = Color.OrangeRed;

		[PropertyConfig( "Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries" )]
		[DefaultValue( true )]
		public bool DisplaySummary { get; set; } = true;

		[PropertyConfig( "Display MA Value", "Display the moving average value.", CustomGroup = "Summaries" )]
		[DefaultValue( true )]
		public bool DisplayMASummary { get; set; } = true;

		/// <summary>
		/// These three values are handed to the BarMovingAverage constructor, so changing any of
		/// them through its property nulls mMA and forces a recompute.
		/// </summary>
		private MAType mMAType = MAType.HMA;
		private MAPriceType mPriceType = MAPriceType.Closing;
		private int mPeriods = 9;
		/// <summary>
		/// Used only when drawing, as the shift passed to DrawLinePlot, so changing it does not
		/// trigger a recompute.
		/// </summary>
		private int mOffset = 0;

		private Color mLineColor = Color.DarkBlue;
		private int mLineThickness = 1;

		/// <summary>
		/// Null means no computation has been built yet; OnUpdateStudy uses that to choose between
		/// a full build and an incremental update.
		/// </summary>
		private BarMovingAverage mMA = null;
		/// <summary>
		/// Created once and handed to every new BarMovingAverage, so the update subscription made
		/// in the constructor stays attached across rebuilds.
		/// </summary>
		private DataSeries mData = new DataSeries();

		#endregion Private attributes

		public HMAStudy( ChartPanel chart, BarInterval interval, IMarket market, string restoreID ) : base( chart, interval, market, restoreID, "HMA" )
		{
			// Relays series changes as this study's own DataSourceUpdated event.
			mData.DataSourceUpdated += (sender, e) => this.OnDataSourceUpdated(e);
		}

		private void OnDataSourceUpdated( DataSeriesUpdatedEventArgs e )
		{
			// Raises only when someone has subscribed; handler exceptions are traced and swallowed
			// so a failing listener cannot break the computation that changed the series.
			if( null != this.DataSourceUpdated )
			{
				try
				{
					this.DataSourceUpdated( this, e );
				}
				catch ( Exception exc )
				{
					Tracing.ErrorTrace( "HMAStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", exc );
				}
			}
		}

		#region Public properties

		[RequiresRole(UserRole.Standard)]
		[PropertyConfig( "Bar Interval", "Bar size for this study.", Restorable = false )]
		[DefaultOverridable(false)]
		public BarInterval BarSize
		{
			get { return this.BarInterval; }
			set { this.BarInterval = value; }
		}

		[PropertyConfig( "Custom Label", "Custom label for this study." )]
		[DefaultValue( "HMA" )]
		[DefaultOverridable(false)]
		public string Label
		{
			get { return this.CustomLabel; }
			set
			{
				// An empty label falls back to "HMA"; null is not replaced.
				if( value == string.Empty )
				{
					value = "HMA";
				}
				this.CustomLabel = value;
				OnConfigChanged();
			}
		}

		[PropertyConfig( "Moving Avg Type", "The type of moving average to compute." )]
		[DefaultValue( MAType.HMA )]
		public MAType MAComputationType
		{
			get { return mMAType; }
			set
			{
				// The comparison is taken before assigning, so setting the same value again does
				// not rebuild the average.
				bool recompute = ( mMAType != value );
				mMAType = value;
				if ( recompute )
				{
					// Clearing mMA first means the next update or recompute builds a new
					// computation with the new type rather than extending the old one.
					mMA = null;
					RecomputeStudy();
				}
			}
		}

		[PropertyConfig( "Price Type", "The price to use in computing the moving average [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].", 0 )]
		[DefaultValue( MAPriceType.Closing )]
		public MAPriceType PriceType
		{
			get { return mPriceType; }
			set
			{
				bool recompute = ( mPriceType != value );
				mPriceType = value;
				if( recompute )
				{
					mMA = null;
					RecomputeStudy();
				}
			}
		}

		[PropertyConfig( "Periods", "The number of periods to use in computing the moving average.", MinValue = 1, MaxValue = 10000 )]
		[DefaultValue( 9 )]
		public int Periods
		{
			get { return mPeriods; }
			set
			{
				bool recompute = ( mPeriods != value );
				mPeriods = value;
				if ( recompute )
				{
					mMA = null;
					RecomputeStudy();
				}
				// Raised even when the value is unchanged; StudyName embeds the period count, so
				// its displayed name depends on this value.
				OnConfigChanged();
			}
		}

		[PropertyConfig( "Offset", "The number bars to offset the study by (positve value shifts the moving average to the right, negative value shifts it to the left).", MinValue = -10000, MaxValue = 10000 )]
		[DefaultValue( 0 )]
		public int Offset
		{
			get { return mOffset; }
			set { mOffset = value; }
		}

		[PropertyConfig( "Line Color", "The color to the lines of this study." )]
		[DefaultValue( typeof( Color ), nameof( Color.OrangeRed ) )]
		public Color LineColor
		{
			get { return mLineColor; }
			set { mLineColor = value; }
		}

		[PropertyConfig( "Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7 )]
		[DefaultValue( 1 )]
		public int LineThickness
		{
			get { return mLineThickness; }
			set { mLineThickness = value; }
		}

		#endregion Public properties




		#region Overriding

		public override string Id
		{
			get { return this.UniqueId.ToString(); }
		}

		public override string StudyName
		{
			// With the default label and 9 periods this gives "HMA(9)".
			get { return string.Format( "{0}({1})", this.Label, mPeriods ); }
		}

		protected override Summary GetSummary( DateTime time )
		{
			if ( this.DisplaySummary == false )
			{
				return Summary.Empty;
			}
			else if ( mData.Count == 0 )
			{
				return new Summary( SummaryIcon.Line, this.StudyName, this.LineColor );
			}

			BarMovingAverage.MAValue value = null;

			// DateTime.MaxValue asks for the latest value; any other time takes the item nearest
			// to it.
			if ( time != DateTime.MaxValue )
			{
				value = mMA.Data.GetNearestItem( time ) as BarMovingAverage.MAValue;
			}
			else
			{
				value = mMA.Data.GetLastItem() as BarMovingAverage.MAValue;
			}

            if( this.DisplayMASummary )
			{
				string price = this.GetFormattedPrice( value.MA );
				// For example "HMA(9)  " followed by the average formatted as a price.
				return new Summary( SummaryIcon.Line, string.Format( "{0}  {1}", StudyName, price ), LineColor );
			}
			else
			{
				return new Summary( SummaryIcon.Line, string.Format( "{0}", StudyName ), LineColor );
			}
		}

		public override StudyPosition DefaultPosition
		{
			get { return StudyPosition.Overlay; }
		}

		public override IValueScale CreateValueScale()
		{
			// Overlays draw against the price panel's scale and never get one of their own.
			throw new NotSupportedException( "Overlay studies do not support creating value scales. They should always be secondary studies." );
		}

		public override Range<double> GetScaleValueRange( TimeRange range )
		{
			// An empty range means this study adds nothing to the shared scale's extent.
			return Range<double>.Empty;
		}
		
		public override TimeRange GetTimeRange()
		{
			TimeRange range = mData.SeriesTimeRange;
			// If we haven't got any data yet, see if we can derived the range from
			// the underlying bar data
			if ( range.IsEmpty )
			{
				// Falls back to the bar data's range only when there are more bars than periods;
				// with 9 periods that needs at least 10 bars.
				if ( base.BarData.Count > mPeriods )
				{
					return base.BarData.SeriesTimeRange;
				}
			}
			return range;
		}


		public override int PreceedingIntervals
		{
			// Asks for as many earlier bars as the average spans.
			get { return Periods; }
		}

		protected override void OnUpdateStudy()
		{
			if( mMA == null )
			{
				BarDataProvider prov = base.BarDataProvider;
				mMA = new BarMovingAverage( prov, mMAType, mPriceType, mPeriods, mData ); 
				mMA.ReCompute();
			}
			else
			{
				mMA.Update(); 
			}
		}

		protected override void OnRecomputeStudy()
		{
			BarDataProvider prov = base.BarDataProvider;
			// Always builds a fresh computation, whatever mMA held, and fills mData from the
			// start.
			mMA = new BarMovingAverage( prov, mMAType, mPriceType, mPeriods, mData ); 
			mMA.ReCompute();
		}

		public override void Paint( PaintArgs p )
		{
			DrawChartPlot( p );
		}

		protected override void OnResetStudy()
		{
			// Clears the series only; mMA is kept.
			mData.Clear();
		}

		#endregion Overriding




		#region IDataProvider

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
			get { return this.Panel.Category; }
		}

		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		public IConfigCategory ConfigCategory
		{
			// Builds a new category keyed by this study's UniqueId, so its settings are grouped
			// apart from the panel's.
			get { return new SimpleConfigCategory( this.UniqueId, this.StudyName ); }
		}

		public bool FilterProperty( string propertyname )
		{
			if ( propertyname == "LineColor" )
			{
				// Returning true hides the property: the plain line colour is hidden unless
				// single-colour mode is on.
				return this.LineColorMode != LineColorMode.SingleColor;
			}
			if ( propertyname == "RisingLineColor" || propertyname == "FallingLineColor" )
			{
				// The rising and falling colours are hidden unless two-colour mode is on.
				return !( this.LineColorMode == LineColorMode.TwoColor );
			}
			return this.IsPropertyFiltered( propertyname );
		}

		public bool IsEnabled( string propertyname )
		{
			if ( propertyname == "DisplayMASummary" )
			{
				// The value toggle is usable only while summaries are shown at all.
				return this.DisplaySummary;
			}
			return this.IsPropertyEnabled( propertyname );
		}

		public DataDefinition DataDefinition
		{
			get { return BarMovingAverage.DataDef; }
		}

		public IDataSource Data
		{
			get { return mData; }
		}

		#endregion IDataProvider




		#region Private methods

		private void DrawChartPlot( PaintArgs p )
		{
			if( p.IsBuffered )
			{
				// A buffered paint redraws everything, so hit-test data from the previous paint is
				// discarded first.
				this.ClearHitCache();
			}

			if ( p.PlotRange.IsEmpty || mMA == null || mMA.Data.Count == 0 )
			{
				return;
			}

			// Graphics state is saved here and restored in finally, so changes made while drawing
			// do not reach later painting even if drawing fails.
			GraphicsState state = p.Graphics.Save();
			try
			{
				using ( DisposableCollection collection = new DisposableCollection() )
				{
					if ( LineColorMode == LineColorMode.SingleColor )
					{
						Pen pen = new Pen( LineColor, LineThickness );
						pen.EndCap = LineCap.Round;
						p.GC.Add( pen );
					
						this.DrawLinePlot( p, pen, mMA.Data, mMA.DataDefinition[ "MA" ], mOffset );
					}
					else
					{
						Pen pen = new Pen( this.RisingLineColor, LineThickness );
						pen.EndCap = LineCap.Round;
						p.GC.Add( pen );

						Pen pen2 = new Pen( this.FallingLineColor, LineThickness );
						pen2.EndCap = LineCap.Round;
						p.GC.Add( pen2 );

						// Both pens go to DrawLinePlot; which one each segment uses is decided
						// there.
						this.DrawLinePlot( p, pen, pen2, mMA.Data, mMA.DataDefinition[ "MA" ], mOffset );
					}
				}
			}
			catch ( Exception exc )
			{
				// Rendering errors are traced and swallowed so one failing plot does not stop the
				// rest of the paint.
				Tracing.ErrorTrace( "HMAStudy.DrawChartPlot(), Exception during rendering: {0}", exc.ToString() );
			}
			finally
			{
				p.Graphics.Restore( state );
			}
		}
		
		#endregion Private methods
	}
}
