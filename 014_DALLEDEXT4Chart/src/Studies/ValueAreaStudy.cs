/*
 * Overlays market profile levels on the price panel: the point of control, the value area low and
 * high, and their volume-based counterparts, each drawn as a step plot. A
 * Computations.BarValueArea is built from the bar data provider and a callback that fetches
 * profile data from the chart for a given trade date, and it writes into the study's DataSeries.
 * As in other studies, the computation is created and fully recomputed on the first update and
 * updated incrementally after that, while a recompute always replaces it. The display and summary
 * flags only affect painting and the summary lines. The vertical range follows bar prices, since
 * the plot shares the price scale.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Collections.Generic;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketProfile.ChartData;
using DALLEDEX.T4Chart.Scales;

namespace DALLEDEX.T4Chart.Studies
{
	/// <summary>
	/// Chart study for market profile value area.
	/// </summary>
	[Study( "VA", "Value Area (VA)", StudyType.Overlay, StudyCategory.Overlay, Description = "Plot of the market profile value area across the day.", Enabled = true )]
	[Configurable( "Value Area", "Displays a plot of the market profile value area across the day.", UserDefaults = true )]
	internal class ValueAreaStudy : Study, IConfigurable2, IConfigurable, IDataProvider
	{
		#region members

		/// <summary>
		/// Stays null until the first OnUpdateStudy; summaries and painting treat null or an empty
		/// result as "nothing to show".
		/// </summary>
		private Computations.BarValueArea mVA = null;
		/// <summary>
		/// Output series shared by every computation instance; it is cleared on reset but never
		/// replaced, so the constructor subscriptions stay valid.
		/// </summary>
		private DataSeries mData = new DataSeries();
		
		#endregion
		
		#region IConfigurable members

		/// <summary>
		/// Read only when a computation is constructed; the setter triggers no recompute, so a
		/// change applies at the next recompute.
		/// </summary>
		[PropertyConfig( "Symbol Time Range", "The time span in minutes of each TPO symbol.", MinValue = 1, MaxValue = 1440 )]
		[DefaultValue( 30 )]
		public int MinutesPerSymbol { get; set; } = 30;

		[PropertyConfig( "Display Point of Control", "Whether to display the point of control (POC) plot." )]
		[DefaultValue( true )]
		public bool DisplayPOC { get; set; } = true;

		[PropertyConfig( "POC Line Color", "The color to draw the POC line." )]
		[DefaultValue( typeof( Color ), "Red" )]
		public Color POCLineColor { get; set; } = Color.Red;

		[PropertyConfig( "POC Line Thickness", "The thickness of the POC line.", MinValue = 0, MaxValue = 7 )]
		[DefaultValue( 1 )]
		public int POCLineThickness { get; set; } = 1;

		[PropertyConfig( "Display Value Area", "Whether to display the value area (VA) plot." )]
		[DefaultValue( true )]
		public bool DisplayVA { get; set; } = true;

		[PropertyConfig( "VA Line Color", "The color to draw the VA lines." )]
		[DefaultValue( typeof( Color ), "LightGreen" )]
		public Color VALineColor { get; set; } = Color.LightGreen;

		[PropertyConfig( "VA Line Thickness", "The thickness of the VA line.", MinValue = 0, MaxValue = 7 )]
		[DefaultValue( 1 )]
		public int VALineThickness { get; set; } = 1;

		[PropertyConfig( "Display Volume Point of Control", "Whether to display the volume point of control (POCVo) plot." )]
		[DefaultValue( false )]
		public bool DisplayPOCVo { get; set; } = false;

		[PropertyConfig( "POCVo Line Color", "The color to draw the POCVo line." )]
		[DefaultValue( typeof( Color ), "Purple" )]
		public Color POCVoLineColor { get; set; } = Color.Purple;

		[PropertyConfig( "POCVo Line Thickness", "The thickness of the POC line.", MinValue = 0, MaxValue = 7 )]
		[DefaultValue( 1 )]
		public int POCVoLineThickness { get; set; } = 1;

		[PropertyConfig( "Display Volume Value Area", "Whether to display the volume value area (VAVo) plot." )]
		[DefaultValue( false )]
		public bool DisplayVAVo { get; set; } = false;

		[PropertyConfig( "VAVo Line Color", "The color to draw the VAVo lines." )]
		[DefaultValue( typeof( Color ), "LightBlue" )]
		public Color VAVoLineColor { get; set; } = Color.LightBlue;

		[PropertyConfig( "VAVo Line Thickness", "The thickness of the VAVo line.", MinValue = 0, MaxValue = 7 )]
		[DefaultValue( 1 )]
		public int VAVoLineThickness { get; set; } = 1;

		#endregion

		#region IConfigurable summary members

		[PropertyConfig( "Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
		[DefaultValue( true )]
		public bool DisplaySummary { get; set; } = true;

		[PropertyConfig( "Display Point of Control", "Display the point of control (POC) values.", CustomGroup = "Summaries" )]
		[DefaultValue( true )]
		public bool DisplayPOCSummary { get; set; } = true;

		[PropertyConfig( "Display Value Area", "Display the value area (VA) values.", CustomGroup = "Summaries" )]
		[DefaultValue( true )]
		public bool DisplayVASummary { get; set; } = true;

		[PropertyConfig( "Display Volume Point of Control", "Display the volume point of control (POCVo) values.", CustomGroup = "Summaries" )]
		[DefaultValue( false )]
		public bool DisplayPOCVoSummary { get; set; } = false;

		[PropertyConfig( "Display Volume Value Area", "Display the volume value area (VAVo) values.", CustomGroup = "Summaries" )]
		[DefaultValue( false )]
		public bool DisplayVAVoSummary { get; set; } = false;

		#endregion

		#region construction

		public ValueAreaStudy( ChartPanel panel, BarInterval interval, MarketData.IMarket market, string restoreID )
			: base( panel, interval, market, restoreID, "VA" )
		{
			mData.DataSourceUpdated += ( sender, e ) => {
				OnDataSourceUpdated( e );
			};
		}

		/// <summary>
		/// Creates a study that is hosted and updated by another study.
		/// </summary>
		/// <param name="series"></param>
		public ValueAreaStudy( BarDataSeries series )
			: base( series )
		{
			mData.DataSourceUpdated += ( sender, e ) => {
				OnDataSourceUpdated( e );
			};
		}

		/// <summary>
		/// Re-raises series updates with this study as sender, logging and swallowing any
		/// subscriber exception so the series update is not aborted.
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
					Tracing.ErrorTrace( "RealTimeValueAreaStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", new object[] { ex } );
				}
			}
		}

		#endregion

		#region configuration
		
		[PropertyConfig( "Custom Label", "Custom label for this study.", 0 )]
		[DefaultValue( "VA" )]
		[DefaultOverridable( false )]
		public string Label {
			get {
				return CustomLabel;
			}
			set {
				// An empty label falls back to "VA" so the study name shown in summaries never
				// becomes blank.
				if( value == String.Empty )
					value = "VA";

				CustomLabel = value;

				// Notifies the host of the label change, since the setter does nothing else that
				// would trigger a refresh.
				OnConfigChanged();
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
				return String.Format( "{0}", Label );
			}
		}

		/// <summary>
		/// Returns an empty list when summaries are off, and only the study name when there is no
		/// computed data. Otherwise it adds one line for each enabled flag, in the order POC, VA,
		/// POCVo, VAVo. With the defaults this gives two lines, "POC: p" and "VA: low - high".
		/// </summary>
		public override List<Summary> GetSummaries( DateTime time, double? value, bool forceNoVertical )
		{
			List<Summary> summaries = new List<Summary>();

			if (!DisplaySummary)
				return summaries;

			// chart settings summary?
			if ((mVA == null) || (mVA.Data.Count == 0))
			{
				summaries.Add( new Summary( SummaryIcon.Line, StudyName ) );
				return summaries;
			}

			// data specific summary...
			Computations.BarValueArea.VAValue val = null;

			// DateTime.MaxValue is the request for the latest bar; any other time picks the
			// nearest computed item.
			if ( time != DateTime.MaxValue )
				val = mVA.Data.GetNearestItem( time ) as Computations.BarValueArea.VAValue;
			else
				val = mVA.Data.GetLastItem() as Computations.BarValueArea.VAValue;

			if (DisplayPOCSummary)
			{
				Summary sPOC = new Summary( SummaryIcon.Line, String.Format( "POC: {0}", GetFormattedPrice( val.POC ) ), POCLineColor );
				summaries.Add( sPOC );
			}

			if (DisplayVASummary)
			{
				Summary sVA = new Summary( SummaryIcon.Line, String.Format( "VA: {0} - {1}", GetFormattedPrice( val.VALow ), GetFormattedPrice( val.VAHigh ) ), VALineColor );
				summaries.Add( sVA );
			}

			if (DisplayPOCVoSummary)
			{
				Summary sPOCVo = new Summary( SummaryIcon.Line, String.Format( "POCVo: {0}", GetFormattedPrice( val.POCVo ) ), POCVoLineColor );
				summaries.Add( sPOCVo );
			}

			if (DisplayVAVoSummary)
			{
				Summary sVAVo = new Summary( SummaryIcon.Line, String.Format( "VAVo: {0} - {1}", GetFormattedPrice( val.VAVoLow ), GetFormattedPrice( val.VAVoHigh ) ), VAVoLineColor );
				summaries.Add( sVAVo );
			}

			return summaries;
		}

		public override StudyPosition DefaultPosition
		{
			get
			{
				return StudyPosition.Overlay;
			}
		}

		public override IValueScale CreateValueScale()
		{
			// The study always shares the price panel's scale, so the host must never ask it for a
			// scale of its own.
			throw new NotSupportedException( "Overlay studies do not support creating value scales. They should always be secondary studies." );
		}

		public override Range<double> GetScaleValueRange( TimeRange range )
		{
			// get the range by price
			ChartData.BarDataSeries data = this.BarData;
			// Uses the bars' price range so the overlay lines fit the same scale as the prices.
			Range<double> valueRange = data.GetPriceRange( range );

			// NOTE: future chart, use the closes...
			if (valueRange.IsEmpty)
				valueRange = data.Settlements.GetValueRange( range );

			// done
			return valueRange;
		}

		public override TimeRange GetTimeRange()
		{
			ChartData.BarDataSeries data = this.BarData;
			// The time span follows the bar data rather than the computed series.
			return data.SeriesTimeRange;
		}

		public override int PreceedingIntervals
		{
			get
			{
				// Needs no bars before the visible range.
				return 0;
			}
		}

		#endregion

		#region IStudy methods

		protected override void OnUpdateStudy()
		{
			if (mVA == null)
			{			
				BarDataProvider bdp = this.BarDataProvider;
				// The lambda captures Chart and Market, so profile data is fetched lazily for each
				// trade date the computation asks for.
				mVA = new Computations.BarValueArea( bdp, MinutesPerSymbol, ( tradeDate ) => ( Chart.GetProfileData( Market, tradeDate ) ), mData );
				mVA.ReCompute();
			}
			else
				mVA.Update();
		}

		protected override void OnRecomputeStudy()
		{
			BarDataProvider bdp = this.BarDataProvider;
			// Always rebuilt with the current MinutesPerSymbol, which is how a change to that
			// setting takes effect.
			mVA = new Computations.BarValueArea( bdp, MinutesPerSymbol, ( tradeDate ) => ( Chart.GetProfileData( Market, tradeDate ) ), mData );
			mVA.ReCompute();
		}

		public override void Paint( PaintArgs p )
		{
			DrawChartPlot( p );
		}

		protected override void OnResetStudy()
		{
			// The computation is reset before the shared series is cleared; both objects are kept.
			if (mVA != null)
				mVA.Reset();
			mData.Clear();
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
			// A new category keyed by this study's UniqueId and name is returned on each call, so
			// each instance is configured on its own rather than under the panel's category.
			get { return new SimpleConfigCategory( UniqueId, StudyName ); }
		}

		public bool FilterProperty( string propertyname )
		{
			return IsPropertyFiltered( propertyname );
		}

		public bool IsEnabled( string propertyname )
		{
			// The four per-line summary flags can be edited only while the summary as a whole is
			// shown.
			if ((propertyname == "DisplayPOCSummary") ||
				(propertyname == "DisplayVASummary") ||
				(propertyname == "DisplayPOCVoSummary") ||
				(propertyname == "DisplayVAVoSummary"))
				return (DisplaySummary == true);
			return IsPropertyEnabled( propertyname );
		}

		#endregion

		#region IDataProvider properties

		/// <summary>
		/// Raised through OnDataSourceUpdated whenever mData reports an update.
		/// </summary>
		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		public DataDefinition DataDefinition
		{
			get { return Computations.BarValueArea.DataDef; }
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

			// Nothing is drawn for an empty plot area, before the first computation, or when it
			// has produced no items.
			if (( p.PlotRange.IsEmpty ) || ( mVA == null || mVA.Data.Count == 0 ))
				return;

			GraphicsState state = p.Graphics.Save();

			try
			{
				using (DisposableCollection dCol = new DisposableCollection())
				{
					// POC plot
					if (DisplayPOC)
					{
						Pen pocLineColor = new Pen( POCLineColor, POCLineThickness );
						pocLineColor.EndCap = LineCap.Round;
						dCol.Add( pocLineColor );

						// Fields are looked up by name in the computation's data definition, so
						// these names must match the ones it defines.
						this.DrawStepPlot( p, pocLineColor, mVA.Data, mVA.DataDefinition["POC"] );
					}

					// POCVo Plot
					if (DisplayPOCVo)
					{
						Pen pocVoLineColor = new Pen( POCVoLineColor, POCVoLineThickness );
						pocVoLineColor.EndCap = LineCap.Round;
						dCol.Add( pocVoLineColor );

						this.DrawStepPlot( p, pocVoLineColor, mVA.Data, mVA.DataDefinition["POCVo"] );
					}
		
					// VA plot
					if (DisplayVA)
					{
						Pen vaLineColor = new Pen( VALineColor, VALineThickness );
						vaLineColor.EndCap = LineCap.Round;
						dCol.Add( vaLineColor );

						// The value area is drawn as two separate step lines, low and high,
						// sharing one pen.
						this.DrawStepPlot( p, vaLineColor, mVA.Data, mVA.DataDefinition["VALow"] );
						this.DrawStepPlot( p, vaLineColor, mVA.Data, mVA.DataDefinition["VAHigh"] );
					}

					// VAVo Plot
					if (DisplayVAVo)
					{
						Pen vaVoLineColor = new Pen( VAVoLineColor, VAVoLineThickness );
						vaVoLineColor.EndCap = LineCap.Round;
						dCol.Add( vaVoLineColor );

						this.DrawStepPlot( p, vaVoLineColor, mVA.Data, mVA.DataDefinition["VAVoLow"] );
						this.DrawStepPlot( p, vaVoLineColor, mVA.Data, mVA.DataDefinition["VAVoHigh"] );
					}
				}
			}
			catch (Exception e)
			{
				// Rendering errors are logged and swallowed so one failing overlay does not break
				// the paint of the whole chart.
				Tracing.ErrorTrace( "RealTimeValueAreaStudy.DrawChartPlot(), Render failed. {0}", new Object[] { e } );
			}
			finally
			{
				// Restores the graphics state saved before drawing, even when a step plot throws.
				p.Graphics.Restore( state );
			}
		}

		#endregion private methods
	}
}
