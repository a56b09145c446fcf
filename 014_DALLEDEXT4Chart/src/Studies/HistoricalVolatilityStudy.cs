/*
 * Computes historical volatility from bar data and plots it as a single line in its own panel with
 * a two-decimal value scale, also exposing the series through IDataProvider. An HV computation
 * writes into the shared mData series, built on the first OnUpdateStudy and extended by later
 * ones; OnRecomputeStudy always builds a new one. Changing the method, price type or periods
 * triggers RecomputeStudy without clearing mHV, relying on OnRecomputeStudy to replace it. Series
 * changes are relayed as this study's DataSourceUpdated event, and the summary shows the value at
 * a given time to two decimals.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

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
	/// HistoricalVolatilityStudy
	/// </summary>
	[Study( "HV", "Historical Volatility", StudyType.Indicator, StudyCategory.PriceAndVolume, Description = "A measure of price fluctuation over time.", Enabled = true )]
	[Configurable( "Historical Volatility Study", "Displays a measure of price fluctuation over time.", UserDefaults = true )]
	[SupportsPiggyback( "PiggybackMA" )]
	class HistoricalVolatilityStudy : Study, IConfigurable2, IConfigurable, IDataProvider
	{      
		#region Private attributes

		[PropertyConfig( "Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries" )]
		[DefaultValue(true)]
		public bool DisplaySummary { get; set; } = true;

		[PropertyConfig( "Display Volatility Value", "Display the volatility value.", CustomGroup = "Summaries" )]
		[DefaultValue( true )]
		public bool DisplayHVSummary { get; set; } = true;

		/// <summary>
		/// These settings and Args are passed to every HV constructor call.
		/// </summary>
		private int mPeriods = 10;
		private HV.HVMethod mHVMethod = HV.HVMethod.StdDev;
		private MAPriceType mPriceType = MAPriceType.Closing;

		private Color mLineColor = Color.Green;
		private int mLineThickness = 1;

		/// <summary>
		/// Null until the first update or recompute; OnUpdateStudy uses that to decide whether to
		/// build or extend.
		/// </summary>
		private HV mHV = null;
		/// <summary>
		/// Created once and handed to each new HV, so the update subscription made in the
		/// constructor stays attached.
		/// </summary>
		private DataSeries mData = new DataSeries();

		#endregion Private attributes

		public HistoricalVolatilityStudy( ChartPanel chart, BarInterval interval, IMarket market, string restoreID ) : base( chart, interval, market, restoreID, "HV" )
		{
			// Relays series changes as this study's own DataSourceUpdated event.
			mData.DataSourceUpdated += (sender, e) => this.OnDataSourceUpdated(e);
		}

		private void OnDataSourceUpdated( DataSeriesUpdatedEventArgs e )
		{
			// Raises only when someone has subscribed; handler exceptions are traced and swallowed
			// so a failing listener cannot break the computation.
			if( null != this.DataSourceUpdated )
			{
				try
				{
					this.DataSourceUpdated( this, e );
				}
				catch ( Exception exc )
				{
					Tracing.ErrorTrace( "HistoricalVolatilityStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", exc );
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
		[DefaultValue( "HV" )]
		[DefaultOverridable(false)]
		public string Label
		{
			get { return this.CustomLabel; }
			set
			{
				// An empty label falls back to "HV"; null is not replaced.
				if( value == string.Empty )
				{
					value = "HV";
				}
				this.CustomLabel = value;
				OnConfigChanged();
			}
		}

		[PropertyConfig( "Method", "The method to use in computing the indicator." )]
		[DefaultValue( HV.HVMethod.StdDev )]
		public HV.HVMethod Method
		{
			get { return mHVMethod; }
			set
			{
				// mHV is left in place here because OnRecomputeStudy replaces it unconditionally.
				bool recompute = ( mHVMethod != value );
				mHVMethod = value;
				if ( recompute )
				{
					RecomputeStudy();
				}
				OnConfigChanged();
			}
		}		

		[PropertyConfig( "Price Type", "The price to use in computing the Bollinger Bands [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ]." )]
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
					RecomputeStudy();
				}
			}
		}		

		[PropertyConfig( "Periods", "The number of periods to use in computing the indicator.", MinValue = 1, MaxValue = 10000 )]
		[DefaultValue( 10 )]
		public int Periods
		{
			get { return mPeriods; }
			set
			{
				bool recompute = ( mPeriods != value );
				mPeriods = value;
				if ( recompute )
				{
					RecomputeStudy();
				}
				// Raised even when unchanged; StudyName embeds the period count.
				OnConfigChanged();
			}
		}

		[PropertyConfig( "Line Color", "The color to draw the accumulation/distribution line." )]
		[DefaultValue( typeof( Color ), nameof( Color.Green ) )]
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
			// With the default label and 10 periods this gives "HV(10)".
			get { return string.Format( "{0}({1})", Label, mPeriods ); }
		}

		protected override Summary GetSummary( DateTime time )
		{
			if ( this.DisplaySummary == false )
			{
				return Summary.Empty;
			}
			else if ( mData.Count == 0 )
			{
				return new Summary( SummaryIcon.Line, this.StudyName, LineColor );
			}

			// With the value toggle off, only the name is shown.
			if ( this.DisplayHVSummary == false )
			{
				return new Summary( SummaryIcon.Line, this.StudyName, LineColor );
			}

			HV.HVValue value = null;

			// DateTime.MaxValue asks for the latest value; any other time takes the nearest item.
			if ( time != DateTime.MaxValue )
			{
				value = mData.GetNearestItem( time ) as HV.HVValue;
			}
			else
			{
				// Indexing the last element is valid because an empty series already returned
				// above.
				value = mData[ mData.Count - 1 ] as HV.HVValue;
			}

			// N2 gives two decimals, for example "HV(10)  12.34".
			return new Summary( SummaryIcon.Line, string.Format( "{0}  {1:N2}", StudyName, value.HV ), LineColor );
		}

		public override StudyPosition DefaultPosition
		{
			get { return StudyPosition.Separate; }
		}

		public override IValueScale CreateValueScale()
		{
			ValueScaleOptions options = new ValueScaleOptions();

			ValueScale scale = new ValueScale( Panel, options );
			// Two decimals match the summary's N2 format; the optimal-scale option is added to
			// whatever features the scale already has.
			scale.Decimals = 2;

			scale.OptionalFeatures |= ScaleOptitionalFeatures.EnableOptimalScaleOption;

			return scale;
		}

		public override Range<double> GetScaleValueRange( TimeRange range )
		{
			// The scale spans the computed values that fall inside the visible time range.
			return mData.GetValueRange( range );
		}

		public override TimeRange GetTimeRange()
		{
			return mData.SeriesTimeRange;
		}

		public override int PreceedingIntervals
		{
			// Asks for as many earlier bars as the volatility window spans.
			get { return mPeriods; }
		}

		protected override void OnUpdateStudy()
		{
			// The first update builds and fully computes; later ones only extend the existing
			// series.
			if( mHV == null )
			{
				BarDataProvider prov = base.BarDataProvider;
				mHV = new HV( prov, mHVMethod, mPriceType, mPeriods, Args, mData );
				mHV.ReCompute();
			}
			else
			{
				mHV.Update();
			}
		}
		protected override void OnRecomputeStudy()
		{
			BarDataProvider prov = base.BarDataProvider;
			// Always builds a new HV with the current settings and fills mData from the start.
			mHV = new HV( prov, mHVMethod, mPriceType, mPeriods, Args, mData );
			mHV.ReCompute();
		}

		public override void Paint( PaintArgs p )
		{
			DrawChartPlot( p );
		}

		protected override void OnResetStudy()
		{
			// Clears the series only; mHV is kept.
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
			// Uses the panel's category, so these settings appear under the panel's group.
			get { return this.Panel.ConfigCategory; }
		}

		public bool FilterProperty( string propertyname )
		{
			// Price type is hidden unless the method is StdDev; other methods do not offer it as a
			// setting.
			if ( propertyname == "PriceType" && this.mHVMethod != HV.HVMethod.StdDev )
			{
				return true;
			}
			return this.IsPropertyFiltered( propertyname );
		}

		public bool IsEnabled( string propertyname )
		{			
			if ( propertyname == "DisplayHVSummary" )
			{
				// The value toggle is usable only while summaries are shown at all.
				return this.DisplaySummary;
			}
			return this.IsPropertyEnabled( propertyname );
		}

		public DataDefinition DataDefinition
		{
			get { return HV.DataDef; }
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

			if( p.PlotRange.IsEmpty || mData == null || mData.Count == 0 )
			{
				return;
			}

			// Graphics state is restored in finally so changes made while drawing do not reach
			// later painting.
			GraphicsState state = p.Graphics.Save();
			try
			{
				using ( DisposableCollection collection = new DisposableCollection() )
				{
					Pen pen = new Pen( mLineColor, mLineThickness );
					pen.EndCap = LineCap.Round;
					collection.Add( pen );

					// Draws the primary field of HV.DataDef from the computed series.
					this.DrawLinePlot( p, pen, mData, this.DataDefinition.PrimaryField );
				}
			}
			catch ( Exception exc )
			{
				// Rendering errors are traced and swallowed so a failing plot does not stop the
				// rest of the paint.
				Tracing.ErrorTrace( "HistoricalVolatilityStudy.DrawChartPlot(), Exception during rendering: {0}", exc.ToString() );
			}
			finally
			{
				p.Graphics.Restore( state );
			}
		}		

		#endregion Private methods		
	}
}
