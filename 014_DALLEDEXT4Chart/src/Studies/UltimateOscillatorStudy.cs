/*
 * Computes the Ultimate Oscillator from the chart's bar data and paints it as a wave plot in its
 * own panel on a fixed 0–100 scale. Results go into the study's own DataSeries, and that series'
 * update events are re-raised as this study's DataSourceUpdated event. The computation object is
 * built on the first update, which runs a full ReCompute; later updates call Update and extend it
 * incrementally. Changing any of the three period counts calls RecomputeStudy, which replaces the
 * computation with one built from the current periods. Reset clears the shared series and resets
 * the current computation.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketProfile.ChartData;
using DALLEDEX.T4Chart.Scales;

namespace DALLEDEX.T4Chart.Studies
{
	/// <summary>
	/// Chart study to display the Ultimate Oscillator (ULT).
	/// </summary>
	[Study( "ULT", "Ultimate Oscillator (ULT)", StudyType.Indicator, StudyCategory.Oscillator, Description = "Combines a market's price action during three different time frames into one bounded oscillator.", Enabled = true )]
	[Configurable( "ULT", "Combines a market's price action during three different time frames into one bounded oscillator.", UserDefaults = true )]
	[SupportsPiggyback( "PiggybackMA" )]
	internal class UltimateOscillatorStudy : Study, IConfigurable2, IConfigurable, IDataProvider
	{
		#region members

		/// <summary>
		/// The three window lengths go to the computation in this order, and the largest of them
		/// sets PreceedingIntervals.
		/// </summary>
		private int mPeriods1 = 7;
		private int mPeriods2 = 14;
		private int mPeriods3 = 28;

		private Color mLineColor = Color.Crimson;
		private int mLineThickness = 1;

		private Color mFillColor = Color.Goldenrod;
		private Color mScaleColor = Color.Black;

		/// <summary>
		/// Stays null until the first OnUpdateStudy, and OnRecomputeStudy replaces it; every
		/// instance writes into mData.
		/// </summary>
		private Computations.UltimateOscillator mULT = null;
		/// <summary>
		/// Created once and never replaced, only cleared, so the event subscription made in either
		/// constructor stays attached for the study's lifetime.
		/// </summary>
		private DataSeries mData = new DataSeries();

		#endregion

		#region IConfigurable members

		#region IConfigurable summary members

		[PropertyConfig( "Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries" )]
		[DefaultValue( true )]
		public bool DisplaySummary { get; set; } = true;

		[PropertyConfig( "Display Oscillator Value", "Display the oscillator value.", CustomGroup = "Summaries" )]
		[DefaultValue( true )]
		public bool DisplayOscSummary { get; set; } = true;

		#endregion

		#endregion

		#region construction

		public UltimateOscillatorStudy( ChartPanel chart, BarInterval interval, MarketData.IMarket market, string restoreID )
			: base( chart, interval, market, restoreID, String.Empty )
		{
			// Lets IDataProvider consumers observe changes to the oscillator series.
			mData.DataSourceUpdated += ( sender, e ) => {
				OnDataSourceUpdated( e );
			};
		}

		/// <summary>
		/// Creates a study that is hosted and updated by another study.
		/// </summary>
		/// <param name="series"></param>
		public UltimateOscillatorStudy( BarDataSeries series )
			: base( series )
		{
			mData.DataSourceUpdated += ( sender, e ) => {
				OnDataSourceUpdated( e );
			};
		}

		/// <summary>
		/// Re-raises series updates with this study as sender; a subscriber's exception is logged
		/// and swallowed so it cannot abort the series update that triggered it.
		/// </summary>
		void OnDataSourceUpdated( DataSeriesUpdatedEventArgs e )
		{
			if (DataSourceUpdated != null)
			{
				try
				{
					DataSourceUpdated( this, e );
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace( "UltimateOscillatorStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", new object[] { ex } );
				}
			}
		}

		#endregion

		#region configuration
		
		[PropertyConfig( "Custom Label", "Custom label for this study." )]
		[DefaultValue( "" )]
		[DefaultOverridable( false )]
		public string Label { get => CustomLabel; set => CustomLabel = value; }

		[PropertyConfig( "Osc 1 Periods", "The number of periods to use for oscillator 1.", MinValue = 1, MaxValue = 10000 )]
		[DefaultValue( 7 )]
		public int Osc1Periods {
			get {
				return mPeriods1;
			}
			set {
				// The field is always assigned, but a recompute runs only when the value really
				// changes; setting 14 when it is already 14 costs nothing.
				bool res = ( mPeriods1 != value );
				mPeriods1 = value;
				if (res)
					RecomputeStudy();
			}
		}

		[PropertyConfig( "Osc 2 Periods", "The number of periods to use for oscillator 2.", MinValue = 1, MaxValue = 10000 )]
		[DefaultValue( 14 )]
		public int Osc2Periods {
			get {
				return mPeriods2;
			}
			set {
				bool res = ( mPeriods2 != value );
				mPeriods2 = value;
				if (res)
					RecomputeStudy();
			}
		}

		[PropertyConfig( "Osc 3 Periods", "The number of periods to use for oscillator 3.", MinValue = 1, MaxValue = 10000 )]
		[DefaultValue( 28 )]
		public int Osc3Periods {
			get {
				return mPeriods3;
			}
			set {
				bool res = ( mPeriods3 != value );
				mPeriods3 = value;
				if (res)
					RecomputeStudy();
			}
		}

		/// <summary>
		/// Colours and thickness are read only when painting, so changing them needs no recompute.
		/// </summary>
		[PropertyConfig( "Line Color", "The color to draw the line." )]
		[DefaultValue( typeof( Color ), "Crimson" )]
		public Color LineColor {
			get {
				return mLineColor;
			}
			set {
				mLineColor = value;
			}
		}

		[PropertyConfig( "Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7 )]
		[DefaultValue( 1 )]
		public int LineThickness {
			get {
				return mLineThickness;
			}
			set {
				mLineThickness = value;
			}
		}

		[PropertyConfig( "Fill Color", "The color to fill overbought/oversold regions." )]
		[DefaultValue( typeof( Color ), "Goldenrod" )]
		public Color FillColor {
			get {
				return mFillColor;
			}
			set {
				mFillColor = value;
			}
		}

		[PropertyConfig( "Scale Color", "The color to draw the overbought/oversold lines." )]
		[DefaultValue( typeof( Color ), "Black" )]
		public Color ScaleColor {
			get {
				return mScaleColor;
			}
			set {
				mScaleColor = value;
			}
		}

		#endregion

		#region IChartObject properties

		public override string Id {
			get { return UniqueId.ToString(); }
		}

		#endregion IChartObject properties

		#region IStudy Properties

		public override string StudyName
		{
			get
			{
				// With no custom label the name is built from the periods, for example
				// "ULT(7,14,28)" with the defaults.
				if (CustomLabel == String.Empty)
					return String.Format( "ULT({0},{1},{2})", mPeriods1, mPeriods2, mPeriods3 );
				else
					return CustomLabel;
			}
		}

		/// <summary>
		/// Returns an empty summary when summaries are off and the study name alone when there is
		/// no data or the value display is off. Otherwise it shows the value nearest to the time,
		/// for example "ULT(7,14,28) 63.41".
		/// </summary>
		protected override Summary GetSummary( DateTime time )
		{
			if (!DisplaySummary)
				return Summary.Empty;

			if ((mData == null) || (mData.Count == 0) || (DisplayOscSummary == false))
				return new Summary( SummaryIcon.Area, StudyName, mLineColor );

			// get value to display
			Computations.UltimateOscillator.ULTValue val = null;

			// DateTime.MaxValue serves as the request for the latest value rather than a real
			// time.
			if (time != DateTime.MaxValue)
				val = mData.GetNearestItem( time ) as Computations.UltimateOscillator.ULTValue;
			else
				val = mData.GetLastItem() as Computations.UltimateOscillator.ULTValue;

			// info string
			string info = String.Format( "{0} {1:N2}", StudyName, val.ULT );

			return new Summary( SummaryIcon.Area, info, mLineColor );
		}

		public override StudyPosition DefaultPosition
		{
			get
			{
				return StudyPosition.Separate;
			}
		}

		public override IValueScale CreateValueScale()
		{
			ValueScaleOptions options = new ValueScaleOptions();
			// Adds tight scaling to the default options of the scale for the separate panel.
			options.BehaviorOptions |= (ScaleBehavior.ScaleTight);

			ValueScale vscale = new ValueScale( Panel, options );

			return vscale;
		}

		public override Range<double> GetScaleValueRange( TimeRange range )
		{
			// The oscillator is bounded, so the range is 0 to 100 whatever time range is asked
			// for.
			return new Range<double>( 0d, 100d );
		}

		public override TimeRange GetTimeRange()
		{
			return mData.SeriesTimeRange;
		}

		public override int PreceedingIntervals
		{
			get
			{
				// The largest window plus one; with the defaults that is max(7, 14, 28) + 1 = 29.
				return Math.Max( mPeriods1, Math.Max( mPeriods2, mPeriods3 ) ) + 1;
			}
		}

		#endregion

		#region IStudy methods

		protected override void OnUpdateStudy()
		{
			if (mULT == null)
			{
				mULT = new Computations.UltimateOscillator( BarDataProvider, mPeriods1, mPeriods2, mPeriods3, mData );
				mULT.ReCompute();
			}
			else
				mULT.Update();
		}

		protected override void OnRecomputeStudy()
		{
			// Always uses the current period values, so period edits take effect here.
			mULT = new Computations.UltimateOscillator( BarDataProvider, mPeriods1, mPeriods2, mPeriods3, mData );
			mULT.ReCompute();
		}

		public override void Paint( PaintArgs p )
		{
			DrawChartPlot( p );
		}

		protected override void OnResetStudy()
		{
			// The series is cleared before the computation is reset, and the computation object
			// itself is kept.
			mData.Clear();
			if (mULT != null)
				mULT.Reset();
		}

		#endregion
		
		#region IConfigurable methods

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
			get { return Panel.ConfigCategory; }
		}

		public bool FilterProperty( string propertyname )
		{
			return IsPropertyFiltered( propertyname );
		}

		public bool IsEnabled( string propertyname )
		{
			// The value summary can be edited only while the summary as a whole is shown.
			if (propertyname == "DisplayOscSummary")
				return (DisplaySummary == true);
			return IsPropertyEnabled( propertyname );
		}

		#endregion

		#region IDataProvider properties

		public DataSeries DataSeries
		{
			get { return mData; }
		}

		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		public DataDefinition DataDefinition
		{
			get { return Computations.UltimateOscillator.DataDef; }
		}

		public IDataSource Data
		{
			get { return mData; }
		}

		#endregion IDataProvider properties

		#region private methods
	
		private void DrawChartPlot( PaintArgs p )
		{
			if (p.IsBuffered)
				ClearHitCache();

			// A line needs at least two points, so a series with fewer than two draws nothing.
			if (( p.PlotRange.IsEmpty ) ||
				( mData.Count < 2 ))
				return;

			GraphicsState state = p.Graphics.Save();

			try
			{
				// All pens and the brush are registered here so they are disposed together when
				// the block exits, even on error.
				using (DisposableCollection dCol = new DisposableCollection())
				{
					Pen lineColor = new Pen( mLineColor, mLineThickness );
					lineColor.EndCap = LineCap.Round;
					dCol.Add( lineColor );
                    
					Pen scaleColor = new Pen( mScaleColor );
					scaleColor.DashStyle = DashStyle.Dash;
					dCol.Add( scaleColor );

					Pen zeroLineColor = new Pen( mScaleColor );
					dCol.Add( zeroLineColor );
					
					Brush cloudColor = new SolidBrush( mFillColor );
					dCol.Add( cloudColor );

					// Fixed levels on the 0–100 scale handed to DrawWavePlot together with the
					// dashed scale pen and the fill brush; they are not configurable.
					double scaleMax = 50;
					double normalMax = 80;
					double normalMin = 20;
                    
					// draw a wave plot
					this.DrawWavePlot( p, lineColor, zeroLineColor, scaleColor, cloudColor, mData, Computations.UltimateOscillator.DataDef.PrimaryField, scaleMax, normalMax, normalMin );
				}
			}
			catch (Exception e)
			{
				// Painting errors are logged rather than thrown, so one failing study does not
				// break the paint of the whole chart.
				Tracing.ErrorTrace( "UltimateOscillatorStudy.DrawChartPlot(), Painting error. {0}", new Object[] { e.ToString() } );
			}
			finally
			{
				// Restoring in finally undoes any clip or transform left by DrawWavePlot, even
				// when drawing throws.
				p.Graphics.Restore( state );
			}
		}

		#endregion private methods

	}
}
