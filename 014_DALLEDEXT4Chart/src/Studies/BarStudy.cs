/*
 * Draws one market's price series on a chart panel as OHLC, HLC, candlestick, line, Heiken Ashi,
 * Renko or point-and-figure plots, builds the legend summaries for it, and passes its data updates
 * on to data-provider subscribers. Style properties rebuild the study's BarInterval, and Renko and
 * point-and-figure settings are packed into that interval's extra configuration. Session and
 * settlement options instead ask the chart to reload. Paint dispatches on the chart family, and
 * each of the four plot methods splits its work between a buffered pass for settled bars and an
 * unbuffered pass for the last or pencilled bars. FilterProperty and IsEnabled decide which of
 * these properties the configuration UI shows or greys out, based on the current family and
 * interval.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
	#region BarStudy

	/// <summary>
	/// A sealed study that both renders and configures the price bars. BarData, BarInterval,
	/// Market, Panel and Chart come from the base Study, and the members here read them at call
	/// time.
	/// </summary>
	[Study( "BAR", "Bar Study", StudyType.Indicator, StudyCategory.None, Description = "Represents the price bars on the chart.", Enabled = false )]
	[Configurable( ConfigName = "Bar Study", ConfigDescription = "Displays price bars for a market." )]
	internal sealed class BarStudy : Study, IConfigurable2, IConfigurable, IDataProvider
	{
		#region Private Fields

		/// <summary>
		/// Session window for the bars. Changing it reloads the chart, and the setter always gives
		/// Basic-role users SessionTimeRange.Empty.
		/// </summary>
		private SessionTimeRange mSessionTimeRange = new SessionTimeRange();
		/// <summary>
		/// Matters only while a session range is set, because the setter skips the reload
		/// otherwise. FilterProperty hides it for intervals that are not time-based.
		/// </summary>
		private bool mAlignToSession = true;

		/// <summary>
		/// mChartType picks the plot family (Bar, HeikenAshi, Renko, PointAndFigure) and drives
		/// Paint. mBarType picks the drawing style within the Bar family and is set to CandleStick
		/// when Heiken Ashi is selected.
		/// </summary>
		private ChartType mChartType = ChartType.Bar;
		private BarType mBarType = DALLEDEX.T4Chart.BarType.OHLCBar;
		private bool mCloseWithSettlement = false;
		private bool mBreakOnTradingDay = false;
		/// <summary>
		/// Base price for price-built intervals. It starts bound to the empty market, and
		/// OnMarketChanged rebinds it to the real market while keeping its numeric price.
		/// </summary>
		private IMarketPrice mBarBasePrice = EmptyMarket.Instance.PriceFromPrice( 0 );
		/// <summary>
		/// The Renko and point-and-figure source intervals live here so they survive switching to
		/// another chart type. They are packed into BarInterval's extra configuration under the key
		/// BaseInterval whenever that family is selected.
		/// </summary>
		private BarInterval mRenkoBaseInterval = new BarInterval( ChartType.Renko, ChartInterval.Tick, 1, 0.0 );
		private BarInterval mPointAndFigureBaseInterval = new BarInterval( ChartType.PointAndFigure, ChartInterval.Tick, 1, 0.0 );
		/// <summary>
		/// Price types for the two figure families are kept apart for the same reason and travel in
		/// the extra configuration under RenkoPriceType and PriceType.
		/// </summary>
		private FigureChartPriceType mRenkoPriceType = FigureChartPriceType.Close;
		private FigureChartPriceType mPointAndFigurePriceType = FigureChartPriceType.Close;
		/// <summary>
		/// The box size is stored separately from BarInterval.Period, so it is remembered while the
		/// chart is not point and figure. It also multiplies the market's minimum price increment
		/// to give the vertical step between drawn boxes.
		/// </summary>
		private int mPointAndFigureBoxSize = 1;
		private int mPointAndFigureReversalSize = 1;
		private bool mRenkoWicks = false;

		/// <summary>
		/// Fill and colour are judged on separate bases by default: the fill style compares close
		/// with the previous close, and the colour compares close with open.
		/// </summary>
		private RisingFallingBasis mFillBasis = RisingFallingBasis.CloseVsPrevClose;
		private CandlestickType mFillUp = CandlestickType.Solid;
		private CandlestickType mFillDown = CandlestickType.Solid;

		private RisingFallingBasis mColorBasis = RisingFallingBasis.CloseVsOpen;
		private Color mColorUp = Color.Black;
		private Color mColorDown = Color.Red;

		/// <summary>
		/// With outlining on, candlestick and Renko outlines use mCandlestickOutlineColor instead
		/// of the rising or falling colour.
		/// </summary>
		private bool mOutlineCandleSticks = false;
		private Color mCandlestickOutlineColor = Color.Black;
		private int mLineThickness = 1;

		/// <summary>
		/// When true, GetBarWidth derives widths from the time scale's interval size; when false,
		/// every bar is a fixed 4 pixels wide.
		/// </summary>
		private bool mScaleBarWidths = true;
		/// <summary>
		/// Fade applied to pencilled Renko and point-and-figure bars. The default of 75 gives alpha
		/// 255 × 25 / 100 = 63 in integer arithmetic.
		/// </summary>
		private int mPencilBarFadePercent = 75;

		/// <summary>
		/// mDisplaySummaries is a master switch. The per-field flags below are honoured only while
		/// it is true, in both GetSummaries layouts.
		/// </summary>
		private bool mDisplaySummaries = true;
		private bool mArrangeSummariesVertically = true;
		private bool mDisplayOpenSummary = true;
		private bool mDisplayHighSummary = true;
		private bool mDisplayLowSummary = true;
		private bool mDisplayCloseSummary = true;
		private bool mDisplayHighLowRangeSummary = false;

		/// <summary>
		/// Raised once for each UnderlyingDataUpdated event of the base study, through
		/// OnDataSourceUpdated.
		/// </summary>
		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		#endregion

		#region Construction

		/// <summary>
		/// Creates an instance of the BarStudy class.
		/// </summary>
		/// <param name="market">Market of this study.</param>
		/// <param name="panel">Panel this study is a part of.</param>
		/// <param name="interval">Bar interval for this study.</param>
		/// <param name="restoreID">Unique identifier assigned to this study. If there
		/// is no ID to restore then this parameter should be null.</param>
		public BarStudy( ChartPanel panel, BarInterval interval, IMarket market, string restoreID )
			: base( panel, interval, market, restoreID, String.Empty )
		{
			// swapped colors for secondary studies
			if( market == panel.Chart.GetMarket( StudyMarket.Secondary ) )
			{
				// Studies on the secondary market start with green and blue, so they can be told
				// apart from the primary market's black and red bars.
				mColorUp = Color.Green;
				mColorDown = Color.Blue;
			}

			// Forwards base-study data updates to DataSourceUpdated. The lambda is attached once
			// here and is not removed anywhere in this class.
			UnderlyingDataUpdated += ( sender, e ) => OnDataSourceUpdated( e );
		}

		/// <summary>
		/// Raises DataSourceUpdated if anyone has subscribed. An exception from a subscriber is
		/// traced and swallowed, so it does not propagate back into the code raising
		/// UnderlyingDataUpdated. As with any multicast delegate, subscribers after the one that
		/// threw are not called for that update.
		/// </summary>
		private void OnDataSourceUpdated( DataSeriesUpdatedEventArgs e )
		{
			if( DataSourceUpdated != null )
			{
				try
				{
					DataSourceUpdated( this, e );
				}
				catch( Exception ex )
				{
					// should not throw, if it does swallow this
					Tracing.ErrorTrace( "BarStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex );
				}
			}
		}

		#endregion

		/// <summary>
		/// Returns the pixel width of a bar body. With scaling, 80% of (interval size − 2) is
		/// floored, then an odd result is bumped to the next even number. An interval size of 12
		/// gives floor(8.0) = 8, and 14 gives floor(9.6) = 9, then 10. A size of 2 gives 0, so the
		/// callers' half width is 0 and they take their thin-line branches.
		/// </summary>
		public static float GetBarWidth( float intervalsize, bool scale )
		{
			// Bar width scaling.
			var width = 4.0f;

			if( scale )
			{
				width = (float) Math.Floor( 0.8f * (intervalsize - 2.0f) );
				// Adding the remainder turns an odd width into the next even one, so callers'
				// floored half width is exactly half the body.
				width += (width % 2f);
			}

			return width;
		}

		#region Properties

		/// <summary>
		/// The plot family currently selected. It is read-only here and changes only through the
		/// BarType setter.
		/// </summary>
		public ChartType ChartType
		{
			get { return mChartType; }
		}

		[PropertyConfig( ConfigName = "Chart Type", ConfigDescription = "The type of chart to create." )]
		[DefaultValue( BarChartType.OHLCBar )]
		public BarChartType BarType
		{
			// Folds the family and bar style into the single BarChartType the configuration UI
			// edits. An unhandled combination is traced and reported as OHLCBar.
			get
			{
				if( mChartType == ChartType.Bar )
				{
					switch( mBarType )
					{
						case DALLEDEX.T4Chart.BarType.CandleStick:
							return BarChartType.CandleStick;
						case DALLEDEX.T4Chart.BarType.HLCBar:
							return BarChartType.HLCBar;
						case DALLEDEX.T4Chart.BarType.Line:
							return BarChartType.Line;
						case DALLEDEX.T4Chart.BarType.OHLCBar:
							return BarChartType.OHLCBar;
						default:
							Tracing.ErrorTrace( "BarStudy.BarType_get(), BarType [{0}] is not handled.", mBarType );
							break;
					}
				}
				else if( mChartType == ChartType.HeikenAshi )
				{
					return BarChartType.HeikenAshi;
				}
				else if( mChartType == ChartType.PointAndFigure )
				{
					return BarChartType.PointAndFigure;
				}
				else if( mChartType == ChartType.Renko )
				{
					return BarChartType.Renko;
				}
				else
				{
					Tracing.ErrorTrace( "BarStudy.BarType_get(), [{0}] is not handled.", mChartType );
				}

				return BarChartType.OHLCBar;
			}
			// Switching style rebuilds BarInterval for the new family inside a
			// BeginUpdate/EndUpdate pair, then resets the value scale. Assigning the value the
			// getter already reports returns at once.
			set
			{
				if( BarType == value )
					return;

				Tracing.InfoTrace( "BarStudy.BarType_set(), Changing bar type from {0} to {1}.", BarType, value );
				Chart.BeginUpdate();

				var oldinterval = BarInterval;
				// Renko and point-and-figure intervals carry no time unit to reuse. Leaving those
				// families therefore clears the value scales and carries over a 15-minute bar
				// interval instead.
				if( mChartType == ChartType.Renko || mChartType == ChartType.PointAndFigure )
				{
					Panel.ClearValueScales();
					oldinterval = new BarInterval( ChartType.Bar, ChartInterval.Minute, 15, 0 );
				}

				// Users in any role other than Standard who ask for Renko, point and figure or
				// Heiken Ashi get a 15-minute OHLC chart instead.
				if( ChartSettings.UserRole != UserRole.Standard && (value == BarChartType.Renko || value == BarChartType.PointAndFigure || value == BarChartType.HeikenAshi) )
				{
					Tracing.InfoTrace( "BarStudy.BarType_set(), Changing to default chart due to user role.", value, mBarType );
					mChartType = ChartType.Bar;
					mBarType = DALLEDEX.T4Chart.BarType.OHLCBar;
					BarInterval = new BarInterval( mChartType, ChartInterval.Minute, 15, 0 );
				}
				else
				{
					// The four plain bar styles share the Bar family and keep the previous
					// interval unit and period, with a zero base price. For example, a 5-minute
					// candlestick chart switched to HLC stays 5-minute.
					if( value == BarChartType.CandleStick || value == BarChartType.HLCBar || value == BarChartType.Line || value == BarChartType.OHLCBar )
					{
						mChartType = ChartType.Bar;

						switch( value )
						{
							case BarChartType.CandleStick:
								mBarType = DALLEDEX.T4Chart.BarType.CandleStick;
								break;

							case BarChartType.HLCBar:
								mBarType = DALLEDEX.T4Chart.BarType.HLCBar;
								break;

							case BarChartType.Line:
								mBarType = DALLEDEX.T4Chart.BarType.Line;
								break;

							case BarChartType.OHLCBar:
								mBarType = DALLEDEX.T4Chart.BarType.OHLCBar;
								break;
						}

						BarInterval = new BarInterval( mChartType, oldinterval.Interval, oldinterval.Period, 0 );
					}
					else if( value == BarChartType.HeikenAshi )
					{
						// Heiken Ashi keeps the previous time interval and sets mBarType to
						// CandleStick, which is how Paint and DrawBarChartPlot draw it.
						mChartType = ChartType.HeikenAshi;
						mBarType = DALLEDEX.T4Chart.BarType.CandleStick;

						BarInterval = new BarInterval( mChartType, oldinterval.Interval, oldinterval.Period, 0 );
					}
					else if( value == BarChartType.PointAndFigure )
					{
						mChartType = ChartType.PointAndFigure;
						// Point and figure uses the box size as the period. The base interval,
						// price type and reversal size go into the extra configuration, where the
						// setters below later merge replacements.
						BarInterval = new BarInterval( mChartType, ChartInterval.PointAndFigure, mPointAndFigureBoxSize, new KeyValuePair<string, object>( "BaseInterval", mPointAndFigureBaseInterval ), new KeyValuePair<string, object>( "PriceType", mPointAndFigurePriceType ), new KeyValuePair<string, object>( "PointAndFigureReversalSize", mPointAndFigureReversalSize ) );
					}
					else if( value == BarChartType.Renko )
					{
						mChartType = ChartType.Renko;
						// Renko starts with a period of 1, which is also its brick size. The base
						// interval and price type go into the extra configuration.
						BarInterval = new BarInterval( mChartType, ChartInterval.Renko, 1, new KeyValuePair<string, object>( "BaseInterval", mRenkoBaseInterval ), new KeyValuePair<string, object>( "RenkoPriceType", mRenkoPriceType ) );
					}
					else
					{
						Tracing.ErrorTrace( "BarStudy.BarType_set(), Unknown value: [{0}]", value );
					}
				}

				// Runs after every branch, so the value scale is reset for the new interval before
				// the update bracket closes.
				Panel.ResetValueScale();

				Chart.EndUpdate();
			}
		}

		[PropertyConfig( ConfigName = "Price Type", ConfigDescription = "Whether to price the chart using the market price or using % net change.", Restorable = true )]
		[DefaultValue( PricingType.Price )]
		[UserLevel( ConfigUserLevel.Developer )]
		public PricingType PricingType
		{
			// Always reports Price, and values assigned through configuration are discarded.
			get { return PricingType.Price; }
			set { }
		}

		[PropertyConfig( ConfigName = "Bar Interval", ConfigDescription = "Bar size for this study.", Restorable = false )]
		[DefaultOverridable( false )]
		public BarInterval BarSize
		{
			// Configuration-facing alias for BarInterval. FilterProperty hides it for Renko and
			// point and figure, which are sized by their own properties.
			get { return BarInterval; }
			set { BarInterval = value; }
		}

		#region used by more than one bar type

		[PropertyConfig( ConfigName = "Break on Trading Day", ConfigDescription = "Closes partial bars at the end of the trading day and starts a fresh bar at the start of the next trading date. (CAUTION: This may result in a chart with partial bars.)" )]
		[DefaultValue( false )]
		public bool BreakOnTradingDay
		{
			get { return mBreakOnTradingDay; }
			// Only a real change reloads the chart, since the bars must be rebuilt. FilterProperty
			// shows this option only for Bar charts on tick or volume intervals.
			set
			{
				if( mBreakOnTradingDay == value )
					return;

				mBreakOnTradingDay = value;
				Panel.Chart.ReloadChart( "Break on trading day changed." );
			}
		}

		[PropertyConfig( ConfigName = "Close with Settlement", ConfigDescription = "Close bars using the settlement price when possible. Otherwise bars are closed with the last trade price.", Restorable = true )]
		[DefaultValue( false )]
		public bool CloseWithSettlement
		{
			get { return mCloseWithSettlement; }
			// As with BreakOnTradingDay, the chart is reloaded only when the value actually
			// changes.
			set
			{
				if( mCloseWithSettlement == value )
					return;

				mCloseWithSettlement = value;
				Panel.Chart.ReloadChart( "Close with settlement changed." );
			}
		}

		[PropertyConfig( ConfigName = "Price Bar Base Price", ConfigDescription = "The base price to use for price-based bars (Tick Range, Renko, Point and Figure, etc).", CustomEditor = "PriceSpinEditor;NOTRACK", Restorable = true )]
		[UserLevel( ConfigUserLevel.Developer )]
		[DefaultOverridable( false )]
		public IMarketPrice BarBasePrice
		{
			get { return mBarBasePrice; }
			// The price is stored for any interval, but BarInterval is rebuilt with it only for
			// price-built intervals other than volume. The chart type, unit, period and extra
			// configuration carry over unchanged.
			set
			{
				mBarBasePrice = value;
				if( !BarInterval.IsTimeBased && BarInterval.Interval != ChartInterval.Volume )
					BarInterval = new BarInterval( BarInterval.ChartType, BarInterval.Interval, BarInterval.Period, mBarBasePrice.Price, BarInterval.ExConfg );
			}
		}

		#endregion

		#region Renko properties

		[PropertyConfig( ConfigName = "Base Interval", ConfigDescription = "Bar size the Renko chart is based off of.", Restorable = true )]
		public BarInterval RenkoBaseInterval
		{
			get { return mRenkoBaseInterval; }
			// The new base interval is always remembered. While Renko is showing, it is merged
			// into the current extra configuration under BaseInterval, leaving the other keys, the
			// period and the base price as they were.
			set
			{
				mRenkoBaseInterval = value;
				if( mChartType == ChartType.Renko )
					BarInterval = new BarInterval( ChartType.Renko, ChartInterval.Renko, BarInterval.Period, BarInterval.BasePrice, BarInterval.MergeExConfig( BarInterval.ExConfg, new KeyValuePair<string, object>( "BaseInterval", value ) ) );
			}
		}

		[PropertyConfig( ConfigName = "Base Interval", ConfigDescription = "Bar size the point and figure chart is based off of.", Restorable = true )]
		public BarInterval PointAndFigureBaseInterval
		{
			get { return mPointAndFigureBaseInterval; }
			// Same pattern as RenkoBaseInterval, applied to the interval only while the chart is
			// point and figure.
			set
			{
				mPointAndFigureBaseInterval = value;
				if( mChartType == ChartType.PointAndFigure )
					BarInterval = new BarInterval( ChartType.PointAndFigure, ChartInterval.PointAndFigure, BarInterval.Period, BarInterval.BasePrice, BarInterval.MergeExConfig( BarInterval.ExConfg, new KeyValuePair<string, object>( "BaseInterval", value ) ) );
			}
		}

		[PropertyConfig( ConfigName = "Renko Brick Size", ConfigDescription = "The size of Renko bricks.", MinValue = 1, MaxValue = Int32.MaxValue, CustomEditor = "NoTrackIntEditor;NOTRACK" )]
		public int RenkoBrickSize
		{
			// The brick size is the current interval's period, so outside Renko this reads
			// whatever period the active interval has.
			get { return BarInterval.Period; }
			set
			{
				// Assignments are ignored unless Renko is showing. The price scale's interval
				// multiplier is set to the brick size first, so its grid matches the bricks; for
				// example, a brick size of 4 gives a multiplier of 4.
				if( mChartType == ChartType.Renko )
				{
					var valuescale = Panel.ValueScale as PriceScale;
					if( valuescale != null )
						valuescale.IntervalMultiplier = value;

					// BarInterval is replaced only when the unit, period or base price differs.
					// Replacing it also realigns the base price with mBarBasePrice and keeps the
					// extra configuration.
					if( BarInterval.Interval != ChartInterval.Renko || BarInterval.Period != value || BarInterval.BasePrice != mBarBasePrice.Price )
						BarInterval = new BarInterval( ChartType.Renko, ChartInterval.Renko, value, mBarBasePrice.Price, BarInterval.ExConfg );
				}
			}
		}

		[PropertyConfig( ConfigName = "Renko Price Type", ConfigDescription = "Price type to use for Renko charts." )]
		[DefaultValue( FigureChartPriceType.Close )]
		public FigureChartPriceType RenkoPriceType
		{
			get { return mRenkoPriceType; }
			set
			{
				// After the price type is merged, the primary charting interval is reset from
				// BarSize, which by then returns the newly assigned interval.
				mRenkoPriceType = value;
				if( mChartType == ChartType.Renko )
				{
					BarInterval = new BarInterval( ChartType.Renko, ChartInterval.Renko, BarInterval.Period, BarInterval.BasePrice, BarInterval.MergeExConfig( BarInterval.ExConfg, new KeyValuePair<string, object>( "RenkoPriceType", value ) ) );
					Chart.ResetPrimaryChartingInterval( BarSize );
				}
			}
		}
		#endregion

		#region Point and figure properties

		[PropertyConfig( ConfigName = "Box Size", ConfigDescription = "Point and figure box size.", MinValue = 1, MaxValue = Int32.MaxValue, CustomEditor = "NoTrackIntEditor;NOTRACK" )]
		[DefaultValue( 1 )]
		public int PointAndFigureBoxSize
		{
			get { return mPointAndFigureBoxSize; }
			set
			{
				// Unlike the Renko brick size, the box size is stored even when point and figure
				// is not showing, so it applies the next time that family is selected.
				mPointAndFigureBoxSize = value;
				if( mChartType == ChartType.PointAndFigure )
				{
					var valuescale = Panel.ValueScale as PriceScale;
					if( valuescale != null )
						valuescale.IntervalMultiplier = value;

					// Rebuilds only on an actual difference, mirroring RenkoBrickSize. The period
					// becomes the stored box size and the base price becomes mBarBasePrice.
					if( BarInterval.Interval != ChartInterval.PointAndFigure || BarInterval.Period != value || BarInterval.BasePrice != mBarBasePrice.Price )
					{
						BarInterval = new BarInterval( ChartType.PointAndFigure, ChartInterval.PointAndFigure, mPointAndFigureBoxSize, mBarBasePrice.Price, BarInterval.ExConfg );
					}
				}
			}
		}

		[PropertyConfig( ConfigName = "Reversal Size", ConfigDescription = "Point and figure reversal size.", MinValue = 1, MaxValue = Int32.MaxValue, CustomEditor = "NoTrackIntEditor;NOTRACK" )]
		[DefaultValue( 1 )]
		public int PointAndFigureReversalSize
		{
			get { return mPointAndFigureReversalSize; }
			set
			{
				// The reversal size is always remembered. With point and figure showing, it is
				// merged into the extra configuration, the period is taken from the stored box
				// size, and the primary charting interval is reset.
				mPointAndFigureReversalSize = value;
				if( mChartType == ChartType.PointAndFigure )
				{
					BarInterval = new BarInterval( ChartType.PointAndFigure, ChartInterval.PointAndFigure, mPointAndFigureBoxSize, BarInterval.BasePrice, BarInterval.MergeExConfig( BarInterval.ExConfg, new KeyValuePair<string, object>( "PointAndFigureReversalSize", value ) ) );
					Chart.ResetPrimaryChartingInterval( BarSize );
				}
			}
		}


		[PropertyConfig( ConfigName = "Price Type", ConfigDescription = "Price to use when building an interval based point and figure chart." )]
		[DefaultValue( FigureChartPriceType.Close )]
		public FigureChartPriceType PointAndFigurePriceType
		{
			get { return mPointAndFigurePriceType; }
			set
			{
				// Merged under the PriceType key, the same key the BarType setter uses when it
				// first builds the point-and-figure interval.
				mPointAndFigurePriceType = value;
				if( mChartType == ChartType.PointAndFigure )
				{
					BarInterval = new BarInterval( ChartType.PointAndFigure, ChartInterval.PointAndFigure, BarInterval.Period, BarInterval.BasePrice, BarInterval.MergeExConfig( BarInterval.ExConfg, new KeyValuePair<string, object>( "PriceType", value ) ) );
					Chart.ResetPrimaryChartingInterval( BarSize );
				}
			}
		}

		#endregion

		#region Bar-only properties

		[PropertyConfig( ConfigName = "Session Time Range", ConfigDescription = "The time range for the session.", CustomEditor = "SessionTimeRangeEditor" )]
		[RequiresRole( UserRole.Standard )]
		public SessionTimeRange SessionTimeRange
		{
			get { return mSessionTimeRange; }
			set
			{
				// Basic-role users are limited to an empty session range, whatever value was
				// assigned.
				if( ChartSettings.UserRole == UserRole.Basic )
					value = SessionTimeRange.Empty;

				// The equality check stops a repeated assignment from reloading the chart.
				if( mSessionTimeRange.Equals( value ) )
					return;

				mSessionTimeRange = value;

				Panel.Chart.ReloadChart( "Session time range changed." );
			}
		}

		[PropertyConfig( ConfigName = "Align Bars to Session", ConfigDescription = "Whether to align the bar times to the session or not." )]
		[RequiresRole( UserRole.Standard )]
		[DefaultValue( true )]
		public bool AlignToSession
		{
			get { return mAlignToSession; }
			set
			{
				if( mAlignToSession == value )
					return;

				mAlignToSession = value;

				// With no session range there is nothing to realign, so only the flag changes.
				if( !mSessionTimeRange.IsEmpty )
					Panel.Chart.ReloadChart( "Align to session changed." );
			}
		}

		#endregion

		#region OHLC, candlesticks, all bar charts

		/// <summary>
		/// This and the styling properties that follow are plain stores. They are read on the next
		/// paint and trigger no reload.
		/// </summary>
		[PropertyConfig( ConfigName = "Fill Based On", ConfigDescription = "How to determine the fill style." )]
		[DefaultValue( RisingFallingBasis.CloseVsPrevClose )]
		public RisingFallingBasis FillBasis
		{
			get { return mFillBasis; }
			set { mFillBasis = value; }
		}

		[PropertyConfig( ConfigName = "Draw Wicks", ConfigDescription = "Draw wicks on the Renko chart chart." )]
		[DefaultValue( false )]
		public bool RenkoWicks
		{
			get { return mRenkoWicks; }
			set { mRenkoWicks = value; }
		}

		[PropertyConfig( ConfigName = "Rising Fill", ConfigDescription = "Candlestick style for \"rising\" bars (Close > Open or Close > Previous Close)." )]
		[DefaultValue( CandlestickType.Solid )]
		public CandlestickType RisingCandlestickType
		{
			get { return mFillUp; }
			set { mFillUp = value; }
		}

		[PropertyConfig( ConfigName = "Falling Fill", ConfigDescription = "Candlestick style for \"falling\" bars (Close < Open or Close < Previous Close)." )]
		[DefaultValue( CandlestickType.Solid )]
		public CandlestickType FallingCandlestickType
		{
			get { return mFillDown; }
			set { mFillDown = value; }
		}

		[PropertyConfig( ConfigName = "Color Based On", ConfigDescription = "How to determine the color style." )]
		[DefaultValue( RisingFallingBasis.CloseVsOpen )]
		public RisingFallingBasis ColorBasis
		{
			get { return mColorBasis; }
			set { mColorBasis = value; }
		}

		[PropertyConfig( ConfigName = "Rising Color", ConfigDescription = "Color for \"rising\" bars (Close > Previous Close or Close > Open)." )]
		[DefaultValue( typeof( Color ), "Black" )]
		[ThemeDefaultValue( "", typeof( Color ), "Black" )]
		[ThemeDefaultValue( "Dark", typeof( Color ), "Green" )]
		public Color RisingColor
		{
			get { return mColorUp; }
			set { mColorUp = value; }
		}

		[PropertyConfig( ConfigName = "Falling Color", ConfigDescription = "Color for \"falling\" bars (Close < Previous Close or Close < Open)." )]
		[DefaultValue( typeof( Color ), "Red" )]
		[ThemeDefaultValue( "", typeof( Color ), "Red" )]
		[ThemeDefaultValue( "Dark", typeof( Color ), "Red" )]
		public Color FallingColor
		{
			get { return mColorDown; }
			set { mColorDown = value; }
		}

		[PropertyConfig( ConfigName = "Outline Candlesticks", ConfigDescription = "Whether to draw an outline around the candlesticks." )]
		[DefaultValue( false )]
		public bool OutlineCandlesticks
		{
			get { return mOutlineCandleSticks; }
			set { mOutlineCandleSticks = value; }
		}

		[PropertyConfig( ConfigName = "Outline Color", ConfigDescription = "For the candlestick outline and tail." )]
		[DefaultValue( typeof( Color ), "Black" )]
		[ThemeDefaultValue( "Dark", typeof( Color ), "WhiteSmoke" )]
		public Color CandlestickOutlineColor
		{
			get { return mCandlestickOutlineColor; }
			set { mCandlestickOutlineColor = value; }
		}

		#endregion

		/// <summary>
		/// Pen width for every renderer here, including the settlement lines and the
		/// point-and-figure crosses and circles.
		/// </summary>
		[PropertyConfig( ConfigName = "Line Thickness", ConfigDescription = "The thickness of the line.", MinValue = 1, MaxValue = 10 )]
		[DefaultValue( 1 )]
		[DefaultOverridable( true )]
		public int LineThickness
		{
			get { return mLineThickness; }
			set { mLineThickness = value; }
		}

		/// <summary>
		/// Read only by RenderRenkoBar and RenderPointAndFigureBar, and only for bars drawn as
		/// pencilled.
		/// </summary>
		[PropertyConfig( ConfigName = "Pencil Bar Fade %", ConfigDescription = "How much to fade pencilled-in renko and point and figure bars.", MinValue = 0, MaxValue = 100 )]
		[DefaultValue( 75 )]
		public int PencilBarFadePercent
		{
			get { return mPencilBarFadePercent; }
			set { mPencilBarFadePercent = value; }
		}

		[PropertyConfig( ConfigName = "Scale Bar Widths", ConfigDescription = "If true bars are stretched horizontally to minimze gap between them." )]
		[UserLevel( ConfigUserLevel.Developer )]
		[DefaultValue( true )]
		public bool ScaleBarWidths
		{
			get { return mScaleBarWidths; }
			set { mScaleBarWidths = value; }
		}


		[PropertyConfig( ConfigName = "Display Values", ConfigDescription = "Whether to display the summary values for this study or not.", CustomGroup = "Summaries" )]
		[DefaultValue( true )]
		public bool DisplaySummaries
		{
			get { return mDisplaySummaries; }
			set { mDisplaySummaries = value; }
		}

		[PropertyConfig( ConfigName = "Arrange Vertically", ConfigDescription = "Whether to display the summaries vertically or on a single line.", CustomGroup = "Summaries" )]
		[DefaultValue( true )]
		public bool ArrangeSummariesVertically
		{
			get { return mArrangeSummariesVertically; }
			set { mArrangeSummariesVertically = value; }
		}

		[PropertyConfig( ConfigName = "Display Open", ConfigDescription = "Display the open summary.", CustomGroup = "Summaries" )]
		[DefaultValue( true )]
		public bool DisplayOpenSummary
		{
			get { return mDisplayOpenSummary; }
			set { mDisplayOpenSummary = value; }
		}

		[PropertyConfig( ConfigName = "Display High", ConfigDescription = "Display the high summary.", CustomGroup = "Summaries" )]
		[DefaultValue( true )]
		public bool DisplayHighSummary
		{
			get { return mDisplayHighSummary; }
			set { mDisplayHighSummary = value; }
		}

		[PropertyConfig( ConfigName = "Display Low", ConfigDescription = "Display the low summary.", CustomGroup = "Summaries" )]
		[DefaultValue( true )]
		public bool DisplayLowSummary
		{
			get { return mDisplayLowSummary; }
			set { mDisplayLowSummary = value; }
		}

		[PropertyConfig( ConfigName = "Display Close", ConfigDescription = "Display the close summary.", CustomGroup = "Summaries" )]
		[DefaultValue( true )]
		public bool DisplayCloseSummary
		{
			get { return mDisplayCloseSummary; }
			set { mDisplayCloseSummary = value; }
		}

		[PropertyConfig( ConfigName = "Display High/Low Range", ConfigDescription = "Display the high/low range summary.", CustomGroup = "Summaries" )]
		[DefaultValue( false )]
		public bool DisplayHighLowRangeSummary
		{
			get { return mDisplayHighLowRangeSummary; }
			set { mDisplayHighLowRangeSummary = value; }
		}

		#endregion

		#region Protected and Private Methods

		/// <summary>
		/// Rebinds the base price to the new market while keeping its numeric price, so price-built
		/// intervals keep the same base. The cast expects Market to be a ProxyMarket; any other
		/// type throws InvalidCastException.
		/// </summary>
		protected override void OnMarketChanged()
		{
			Tracing.Trace( "BarStudy.OnMarketChanged(), Market changed from {0} to {1}", mBarBasePrice.Market.MarketID, Market.MarketID );
			if( mBarBasePrice.Market != ((ProxyMarket) Market).Market )
				mBarBasePrice = Market.PriceFromPrice( mBarBasePrice.Price );
		}

		public override string Id
		{
			get { return UniqueId.ToString(); }
		}

		/// <summary>
		/// A non-empty custom label takes priority; otherwise the market description is used.
		/// </summary>
		public override string StudyName
		{
			get
			{
				if( CustomLabel == String.Empty )
					return GetMarketDescription();
				return CustomLabel;
			}
		}

		/// <summary>
		/// Builds the legend entries for the bar at time. The vertical layout returns a
		/// market-state entry followed by one entry per enabled field. The horizontal layout, also
		/// used when forceNoVertical is set, returns a single market-state entry whose text joins
		/// the label and fields with spaces, e.g. "label O:100 H:102 L:99 C:101".
		/// </summary>
		public override List<Summary> GetSummaries( DateTime time, double? value, bool forceNoVertical )
		{
			var summaries = new List<Summary>();
			var type = SummaryIcon.PriceOHLC;
			string defaultLabel = "Last Price";

			// set the default most descriptive label and summary type
			string market = GetMarketDescription();
			if( market != String.Empty )
				defaultLabel = market;

			// Renko and point and figure keep the PriceOHLC icon chosen above.
			switch( BarType )
			{
				case BarChartType.OHLCBar:
					type = SummaryIcon.PriceOHLC;
					break;

				case BarChartType.HLCBar:
					type = SummaryIcon.PriceHLC;
					break;

				case BarChartType.CandleStick:
					type = SummaryIcon.PriceCandleStick;
					break;

				case BarChartType.Line:
					type = SummaryIcon.PriceLine;
					break;

				case BarChartType.HeikenAshi:
					type = SummaryIcon.PriceCandleStick;
					break;

				case BarChartType.PointAndFigure: // intentional fall through
				case BarChartType.Renko:
					break;
			}

			// With no bars at all, a single label entry is returned, suffixed with "(No
			// Permission)" when the market is missing or not permissioned.
			if( BarData.IsEmpty )
			{
				if( Market != null && Market.IsPermissioned )
					summaries.Add( new Summary( type, defaultLabel ) );
				else
					summaries.Add( new Summary( type, defaultLabel + " (No Permission)" ) );

				return summaries;
			}

			IBarDataPoint pt = null;
			// DateTime.MaxValue means the latest bar; any other time takes the nearest bar.
			if( time != DateTime.MaxValue )
				pt = BarData.GetNearestBar( time );
			else
				pt = BarData[BarData.Count - 1];

			// get the bar time at pos
			if( pt != null )
			{
				// determine if the market has been mined yet for this bar
				var tag = pt.Tag as IMarket;
				if( tag != null )
					market = tag.Description;

				if( market != String.Empty )
					defaultLabel = market;
			}
			else
			{
				// When no bar is found for the time, only the market-state entry is returned,
				// coloured by the market mode.
				var noPriceSummary = new Summary( SummaryIcon.MarketStateIndicator, defaultLabel );
				noPriceSummary.IconColor = Chart.DisplayProperties.GetMarketModeColor( Market.MarketMode );
				summaries.Add( noPriceSummary );
				return summaries;
			}

			switch( ChartType )
			{
				case ChartType.PointAndFigure: // intentional fall through
				case ChartType.Renko:
					{
						// Users asked that high and low > low and high even for down bars, #2361
						var high = Math.Max( pt.High, pt.Low );
						var low = Math.Min( pt.High, pt.Low );

						// With mDisplaySummaries off, the vertical layout still returns the label
						// entry, and the horizontal layout returns the label alone.
						if( mArrangeSummariesVertically && !forceNoVertical )
						{
							// add the market ID first
							Summary summary = new Summary( SummaryIcon.MarketStateIndicator, defaultLabel );
							summary.IconColor = Chart.DisplayProperties.GetMarketModeColor( Market.MarketMode );
							summaries.Add( summary );

							if( mDisplayHighSummary && mDisplaySummaries )
							{
								string formattedValue = GetFormattedPrice( high );
								summary = new Summary( type, String.Format( "H:{0}", formattedValue ) );
								summaries.Add( summary );
							}

							if( mDisplayLowSummary && mDisplaySummaries )
							{
								string formattedValue = GetFormattedPrice( low );
								summary = new Summary( type, String.Format( "L:{0}", formattedValue ) );
								summaries.Add( summary );
							}

							if( mDisplayHighLowRangeSummary && mDisplaySummaries )
							{
								// The range uses the reordered pair, so it is never negative here.
								string formattedValue = GetFormattedPrice( high - low );
								summary = new Summary( type, String.Format( "H-L:{0}", formattedValue ) );
								summaries.Add( summary );
							}
						}
						else
						{
							// both studies are displayed on the same line
							var labels = new List<String>();
							labels.Add( defaultLabel ); // Add the security id

							if( mDisplayHighSummary && mDisplaySummaries )
							{
								string formattedValue = GetFormattedPrice( high );
								labels.Add( String.Format( "H:{0}", formattedValue ) );
							}

							if( mDisplayLowSummary && mDisplaySummaries )
							{
								string formattedValue = GetFormattedPrice( low );
								labels.Add( String.Format( "L:{0}", formattedValue ) );
							}

							if( mDisplayHighLowRangeSummary && mDisplaySummaries )
							{
								string formattedValue = GetFormattedPrice( high - low );
								labels.Add( String.Format( "H-L:{0}", formattedValue ) );
							}

							// The label and enabled fields become one space-separated line under a
							// single market-state icon.
							var line = String.Join( " ", labels.ToArray() );
							var lineSummary = new Summary( SummaryIcon.MarketStateIndicator, line );
							lineSummary.IconColor = Chart.DisplayProperties.GetMarketModeColor( Market.MarketMode );
							summaries.Add( lineSummary );
							return summaries;
						}
					}
					break;

				default:
					// All other families show open, high, low, close and range in that order.
					// Unlike the Renko branch, the range here is the raw High − Low.
					if( mArrangeSummariesVertically && !forceNoVertical )
					{
						// add the market ID first
						Summary summary = new Summary( SummaryIcon.MarketStateIndicator, defaultLabel );
						summary.IconColor = Chart.DisplayProperties.GetMarketModeColor( Market.MarketMode );
						summaries.Add( summary );

						if( mDisplayOpenSummary && mDisplaySummaries )
						{
							string formattedValue = GetFormattedPrice( pt.Open );
							summary = new Summary( type, String.Format( "O:{0}", formattedValue ) );
							summaries.Add( summary );
						}

						if( mDisplayHighSummary && mDisplaySummaries )
						{
							string formattedValue = GetFormattedPrice( pt.High );
							summary = new Summary( type, String.Format( "H:{0}", formattedValue ) );
							summaries.Add( summary );
						}

						if( mDisplayLowSummary && mDisplaySummaries )
						{
							string formattedValue = GetFormattedPrice( pt.Low );
							summary = new Summary( type, String.Format( "L:{0}", formattedValue ) );
							summaries.Add( summary );
						}

						if( mDisplayCloseSummary && mDisplaySummaries )
						{
							string formattedValue = GetFormattedPrice( pt.Close );
							summary = new Summary( type, String.Format( "C:{0}", formattedValue ) );
							summaries.Add( summary );
						}

						if( mDisplayHighLowRangeSummary && mDisplaySummaries )
						{
							string formattedValue = GetFormattedPrice( pt.High - pt.Low );
							summary = new Summary( type, String.Format( "H-L:{0}", formattedValue ) );
							summaries.Add( summary );
						}
					}
					else
					{
						// both studies are displayed on the same line
						var labels = new List<String>();
						labels.Add( defaultLabel ); // Add the security id

						if( mDisplayOpenSummary && mDisplaySummaries )
						{
							string formattedValue = GetFormattedPrice( pt.Open );
							labels.Add( String.Format( "O:{0}", formattedValue ) );
						}

						if( mDisplayHighSummary && mDisplaySummaries )
						{
							string formattedValue = GetFormattedPrice( pt.High );
							labels.Add( String.Format( "H:{0}", formattedValue ) );
						}

						if( mDisplayLowSummary && mDisplaySummaries )
						{
							string formattedValue = GetFormattedPrice( pt.Low );
							labels.Add( String.Format( "L:{0}", formattedValue ) );
						}

						if( mDisplayCloseSummary && mDisplaySummaries )
						{
							string formattedValue = GetFormattedPrice( pt.Close );
							labels.Add( String.Format( "C:{0}", formattedValue ) );
						}

						if( mDisplayHighLowRangeSummary && mDisplaySummaries )
						{
							string formattedValue = GetFormattedPrice( pt.High - pt.Low );
							labels.Add( String.Format( "H-L:{0}", formattedValue ) );
						}

						var line = String.Join( " ", labels.ToArray() );
						var lineSummary = new Summary( SummaryIcon.MarketStateIndicator, line );
						lineSummary.IconColor = Chart.DisplayProperties.GetMarketModeColor( Market.MarketMode );
						summaries.Add( lineSummary );
						return summaries;
					}
					break;
			}

			return summaries;
		}

		public override StudyPosition DefaultPosition
		{
			get { return StudyPosition.None; }
		}

		/// <summary>
		/// For Renko and point and figure, the price scale's interval multiplier starts at the
		/// period, which is the brick or box size. The property setters keep it in step afterwards.
		/// </summary>
		public override IValueScale CreateValueScale()
		{
			var scale = new PriceScale( Panel, Market );
			if( BarInterval.Interval == ChartInterval.Renko || BarInterval.Interval == ChartInterval.PointAndFigure )
				scale.IntervalMultiplier = BarInterval.Period;
			return scale;
		}

		/// <summary>
		/// Uses the bar price range over the time range, and falls back to the settlement prices
		/// when no bars fall in it, so the axis can still be sized.
		/// </summary>
		public override Range<double> GetScaleValueRange( TimeRange range )
		{
			var data = BarData;
			var query = data.GetPriceRange( range );

			if( query.IsEmpty )
				query = data.Settlements.GetValueRange( range );

			return query;
		}

		public override TimeRange GetTimeRange()
		{
			return BarData.SeriesTimeRange;
		}

		public override int PreceedingIntervals
		{
			get { return 0; }
		}

		#region Moot
		protected override void OnUpdateStudy()
		{
		}

		protected override void OnRecomputeStudy()
		{
		}
		#endregion

		/// <summary>
		/// Draws the main plot for the chart family, then overlays settlement lines when the chart
		/// enables them, so they sit on top of the bars.
		/// </summary>
		public override void Paint( PaintArgs p )
		{
			switch( mChartType )
			{
				case ChartType.Bar: // intentional fall through
				case ChartType.HeikenAshi:
					// Heiken Ashi is selected with mBarType set to CandleStick, so the line branch
					// is reached through the Bar family's Line style.
					if( mBarType == DALLEDEX.T4Chart.BarType.Line )
					{
						// draw a line chart
						DrawLineChartPlot( p );
					}
					else
					{
						// draw bar, OHLC, or candlestick chart
						DrawBarChartPlot( p );
					}
					break;

				case ChartType.PointAndFigure:
					DrawPointAndFigurePlot( p );
					break;

				case ChartType.Renko:
					DrawRenkoPlot( p );
					break;

				default:
					Tracing.ErrorTrace( "BarStudy.Paint(), ChartType [{0}] not implemeted.", mChartType );
					break;
			}

			if( Chart.ChartProperties.DisplaySettlementPrices )
			{
				DrawSettlementPrices( p );
			}
		}

		protected override void OnResetStudy()
		{
		}

		/// <summary>
		/// A buffered pass redraws every completed bar in range and re-registers hit regions, so
		/// the hit cache is cleared first. An unbuffered pass draws only the last, still-forming
		/// bar on top. An empty plot range or no data draws nothing, render exceptions are traced,
		/// and the graphics state is restored in finally.
		/// </summary>
		private void DrawBarChartPlot( PaintArgs p )
		{
			if( p.IsBuffered )
				ClearHitCache();

			var data = BarData;

			if( p.PlotRange.IsEmpty || data.Count == 0 )
				return;

			// Save the graphics state and set smooth it.
			GraphicsState state = p.Graphics.Save();

			try
			{
				p.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighSpeed;

				var barwidth = GetBarWidth( p.TimeScale.IntervalSize, mScaleBarWidths );
				// The half width is floored: a width of 10 gives 5, and 0 gives 0, which sends
				// RenderBar to its thin branches.
				var halfbarwidth = (float) Math.Floor( barwidth / 2f );

				// Fix for #2361, HA bars are always treated as candle sticks for drawing purposes.
				var lastpoint = data.GetLastBar();
				// Heiken Ashi bars are drawn as candlesticks whatever mBarType holds.
				var bartype = (mChartType == ChartType.HeikenAshi ? DALLEDEX.T4Chart.BarType.CandleStick : mBarType);

				if( p.IsBuffered )
				{
					#region Plot all bars from the starting point (first point is partial) to the next to last data point
					foreach( var pt in data.PointsBetween( p.PlotRange ) )
					{
						// The loop stops at the last bar, which the unbuffered pass draws. The
						// test compares references with the object GetLastBar returned.
						if( pt == lastpoint )
							break;

						// A negative result from the base helper selects the falling colour; zero
						// or positive selects the rising colour.
						var intcolor = GetRisingOrFallingColor( mChartType, mColorBasis, pt );
						var barcolor = (intcolor < 0 ? mColorDown : mColorUp);
						// With outlining on, candle outlines and wicks use the outline colour,
						// while the body fill keeps the rising or falling colour.
						var barpen = (bartype == DALLEDEX.T4Chart.BarType.CandleStick && mOutlineCandleSticks) ? p.GC.GetPen( mCandlestickOutlineColor, mLineThickness ) : p.GC.GetPen( barcolor, mLineThickness );
						var barbrush = p.GC.GetBrush( barcolor );
						// A candle reported as Rising uses the rising fill style; a falling one
						// uses the falling fill style.
						var candlestickType = (GetRisingOrFallingCandle( mChartType, mFillBasis, pt ) == CandlestickType.Rising ? mFillUp : mFillDown);

						// Positions are rounded to whole pixels, so bodies, wicks and ticks line
						// up on pixel boundaries.
						int tpos = (int) Math.Round( p.TimeScale.GetTimePosition( pt.Time ), 0 );
						int highpos = (int) Math.Round( p.ValueScale.ValuePosition( pt.High ), 0 );
						int lowpos = (int) Math.Round( p.ValueScale.ValuePosition( pt.Low ), 0 );
						int openpos = (int) Math.Round( p.ValueScale.ValuePosition( pt.Open ), 0 );
						int closepos = (int) Math.Round( p.ValueScale.ValuePosition( pt.Close ), 0 );

						RenderBar( p.Graphics, barpen, barbrush, bartype, candlestickType, barwidth, halfbarwidth, tpos, highpos, lowpos, openpos, closepos );
					}

					#endregion
				}
				else
				{
					#region Plot pencilled-in last bar:

					// The last bar is drawn only when its time lies inside the plot range.
					if( p.PlotRange.Contains( lastpoint.Time ) )
					{
						var intcolor = GetRisingOrFallingColor( mChartType, mColorBasis, lastpoint );
						var barcolor = (intcolor < 0 ? mColorDown : mColorUp);
						var barpen = (bartype == DALLEDEX.T4Chart.BarType.CandleStick && mOutlineCandleSticks) ? p.GC.GetPen( mCandlestickOutlineColor, mLineThickness ) : p.GC.GetPen( barcolor, mLineThickness );
						var barbrush = p.GC.GetBrush( barcolor );
						var candlestickType = (GetRisingOrFallingCandle( mChartType, mFillBasis, lastpoint ) == CandlestickType.Rising ? mFillUp : mFillDown);

						int tpos = (int) Math.Round( p.TimeScale.GetTimePosition( lastpoint.Time ), 0 );
						int highpos = (int) Math.Round( p.ValueScale.ValuePosition( lastpoint.High ), 0 );
						int lowpos = (int) Math.Round( p.ValueScale.ValuePosition( lastpoint.Low ), 0 );
						int openpos = (int) Math.Round( p.ValueScale.ValuePosition( lastpoint.Open ), 0 );
						int closepos = (int) Math.Round( p.ValueScale.ValuePosition( lastpoint.Close ), 0 );

						RenderBar( p.Graphics, barpen, barbrush, bartype, candlestickType, barwidth, halfbarwidth, tpos, highpos, lowpos, openpos, closepos );
					}

					#endregion
				}
			}
			catch( Exception ex )
			{
				Tracing.ErrorTrace( "BarStudy.DrawBarChartPlot(), Render failed. {0}", ex );
			}
			finally
			{
				// Restore the graphics state to smooth text
				p.Graphics.Restore( state );
			}
		}

		/// <summary>
		/// Bars earlier than the base data point are final and drawn in the buffered pass. Bars at
		/// or after it are drawn faded in the unbuffered pass, followed by the base bar and its
		/// predecessor unfaded on top. With no base point, the buffered pass draws everything in
		/// range and the unbuffered pass draws nothing.
		/// </summary>
		private void DrawRenkoPlot( PaintArgs p )
		{
			if( p.IsBuffered )
				ClearHitCache();

			var data = BarData;

			if( p.PlotRange.IsEmpty || data.Count == 0 )
				return;

			var state = p.Graphics.Save();

			try
			{
				p.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighSpeed;

				// Falling bricks use the falling colour through the "opening" pen and brush, and
				// rising bricks use the rising colour through the "closing" ones. With outlining
				// on, both pens take the outline colour.
				var openingpen = mOutlineCandleSticks ? p.GC.GetPen( mCandlestickOutlineColor, mLineThickness ) : p.GC.GetPen( mColorDown, mLineThickness );
				var closingpen = mOutlineCandleSticks ? p.GC.GetPen( mCandlestickOutlineColor, mLineThickness ) : p.GC.GetPen( mColorUp, mLineThickness );
				var openingbrush = p.GC.GetBrush( mColorDown );
				var closingbrush = p.GC.GetBrush( mColorUp );

				// #3880: variable width bars
				var barwidth = GetBarWidth( p.TimeScale.IntervalSize, mScaleBarWidths );
				var halfbarwidth = (float) Math.Floor( barwidth / 2f );
				// The base data point is read from the series' extra data under BaseDataPoint. It
				// marks where pencilled bars begin.
				var basepoint = data.GetExData( "BaseDataPoint" ) as IBarDataPoint;

				var lastpoint = data.GetLastBar();
				if( p.IsBuffered )
				{
					#region Plot all bars
					foreach( var pt in data.PointsBetween( p.PlotRange ) )
					{
						if( basepoint == null || pt.Time < basepoint.Time )
							RenderRenkoBar( p, pt, false, pt == lastpoint, barwidth, halfbarwidth, openingpen, closingpen, openingbrush, closingbrush );
					}
					#endregion
				}
				else
				{
					if( basepoint != null )
					{
						#region Plot partial and pencilled in last bar

						var partialbars = new List<IBarDataPoint>( data.PointsBetween( p.PlotRange ) );
						foreach( var pt in partialbars )
						{
							// Each bar at or after the base time and inside the plot range is
							// drawn pencilled. live is set for the last bar so its extra wick can
							// show.
							if( pt.Time >= basepoint.Time && p.PlotRange.Contains( pt.Time ) )
								RenderRenkoBar( p, pt, true, pt == lastpoint, barwidth, halfbarwidth, openingpen, closingpen, openingbrush, closingbrush );
						}

						if( p.PlotRange.Contains( basepoint.Time ) )
						{
							// The base bar and the bar before it are redrawn unfaded over any
							// pencilled drawing. Both get live only when the base bar is the last
							// bar.
							RenderRenkoBar( p, basepoint, false, basepoint == lastpoint, barwidth, halfbarwidth, openingpen, closingpen, openingbrush, closingbrush );
							var previousbar = data.GetPreceedingItem( basepoint.Time );
							if( previousbar != null )
								RenderRenkoBar( p, previousbar, false, basepoint == lastpoint, barwidth, halfbarwidth, openingpen, closingpen, openingbrush, closingbrush );
						}
						#endregion
					}
				}
			}
			catch( Exception ex )
			{
				Tracing.ErrorTrace( "BarStudy.DrawRenkoPlot(), Render failed. {0}", ex );
			}
			finally
			{
				// Restore the graphics state to smooth text
				p.Graphics.Restore( state );
			}
		}

		/// <summary>
		/// Follows the DrawRenkoPlot split: bars before the base point are drawn in the buffered
		/// pass, later bars are drawn faded in the unbuffered pass, and then the base bar and its
		/// predecessor are drawn unfaded. Without a base point the unbuffered pass draws nothing.
		/// </summary>
		private void DrawPointAndFigurePlot( PaintArgs p )
		{
			if( p.IsBuffered )
				ClearHitCache();

			var data = BarData;

			if( p.PlotRange.IsEmpty || data.Count == 0 )
				return;

			var state = p.Graphics.Save();

			try
			{
				// #3880: variable width bars
				var xurpen = p.GC.GetPen( mColorUp, mLineThickness );
				var xdrpen = p.GC.GetPen( mColorDown, mLineThickness );
				var barwidth = GetBarWidth( p.TimeScale.IntervalSize, mScaleBarWidths );
				var halfbarwidth = (float) Math.Floor( barwidth / 2f );

				// #3880: The problem with squeezing the graph as
				// currently done is that the boxes end spill over the real boundaries... so
				// next idea is to calculate how to fit one box between whole price increments
				// and decrease the symmetry so that boxes that over shoot can be squeezed.

				var scale = p.ValueScale as PriceScale;
				var pixelsperinterval = scale.IntervalSize;
				// A box spans the smaller of the bar width and the pixels per price interval, and
				// half of that is rounded away from zero. A width of 10 and an interval of 8 give
				// 8, then a half side of 4.
				var pixelsperbox = Math.Min( barwidth, pixelsperinterval );
				var pixelsize = (int) Math.Round( pixelsperbox / 2f, MidpointRounding.AwayFromZero );

				decimal d = data.Market.MinPriceIncrement;
				// The price distance between boxes is the minimum increment times the box size,
				// e.g. 0.25 × 2 = 0.5.
				var boxstep = Convert.ToDouble( d ) * mPointAndFigureBoxSize;

				var basepoint = data.GetExData( "BaseDataPoint" ) as IPointAndFigureDataPoint;
				var lastpoint = data.GetLastBar();
				if( p.IsBuffered )
				{
					#region Plot all bars
					foreach( var pt in data.PointsBetween( p.PlotRange ) )
					{
						if( basepoint == null || pt.Time < basepoint.Time )
							RenderPointAndFigureBar( p, pt as IPointAndFigureDataPoint, false, pixelsize, boxstep, xurpen, xdrpen );
					}

					#endregion
				}
				else
				{
					if( basepoint != null )
					{
						#region Plot partial and pencilled in last bar
						var aslive = data.PointsBetween( p.PlotRange );

						foreach( var pt in aslive )
						{
							if( pt.Time >= basepoint.Time && p.PlotRange.Contains( pt.Time ) )
								RenderPointAndFigureBar( p, pt as IPointAndFigureDataPoint, true, pixelsize, boxstep, xurpen, xdrpen );
						}

						if( p.PlotRange.Contains( basepoint.Time ) )
						{
							RenderPointAndFigureBar( p, basepoint, false, pixelsize, boxstep, xurpen, xdrpen );
							var previousbar = data.GetPreceedingItem( basepoint.Time ) as IPointAndFigureDataPoint;
							if( previousbar != null )
								RenderPointAndFigureBar( p, previousbar, false, pixelsize, boxstep, xurpen, xdrpen );
						}

						#endregion
					}
					else
					{
						// not renderable, no base point
					}
				}
			}
			catch( Exception ex )
			{
				Tracing.ErrorTrace( "BarStudy.DrawBarChartPlot(), Render failed. {0}", ex );
			}
			finally
			{
				// Restore the graphics state to smooth text
				p.Graphics.Restore( state );
			}
		}

		/// <summary>
		/// Draws one column of crosses or circles from High down to Low, one per boxstep. boxsize
		/// is the half side in pixels. When aslive is set, both pens are rebuilt with the pencil
		/// fade alpha.
		/// </summary>
		private void RenderPointAndFigureBar( PaintArgs p, IPointAndFigureDataPoint bar, bool aslive, int boxsize, double boxstep, Pen openingpen, Pen closingpen )
		{
			var xpen = openingpen;
			var open = closingpen;

			if( aslive )
			{
				// Converts the fade to alpha: a fade of 75 gives 255 × 25 / 100 = 63, 0 gives 255,
				// and 100 gives 0.
				int alpha = 255 * (100 - mPencilBarFadePercent) / 100;
				xpen = p.GC.GetPen( Color.FromArgb( alpha, openingpen.Color ), mLineThickness );
				open = p.GC.GetPen( Color.FromArgb( alpha, closingpen.Color ), mLineThickness );
			}

			var pfpt = bar;
			if( pfpt != null )
			{
				int tpos = (int) Math.Round( p.TimeScale.GetTimePosition( bar.Time ), 0 );
				int highpos = (int) Math.Round( p.ValueScale.ValuePosition( bar.High ), 0 );
				int lowpos = (int) Math.Round( p.ValueScale.ValuePosition( bar.Low ), 0 );
				int openpos = (int) Math.Round( p.ValueScale.ValuePosition( bar.Open ), 0 );
				int closepos = (int) Math.Round( p.ValueScale.ValuePosition( bar.Close ), 0 );

				// Walks down from High in boxstep steps while at or above Low. High 100.5, Low
				// 99.5 and step 0.5 visit 100.5, 100.0 and 99.5.
				for( var box = bar.High ; box >= bar.Low ; box -= boxstep )
				{
					int yoffset = (int) Math.Round( p.ValueScale.ValuePosition( box ), MidpointRounding.AwayFromZero );

					// Because && binds tighter than ||, a cross is drawn for every box of a rising
					// column without OneStepBack. A rising column with OneStepBack gets crosses on
					// every box but Low, and a falling column with OneStepBack gets a cross only
					// on its High box. Every other box is a circle.
					if( pfpt.Direction == PointAndFigureDataPoint.BoxDirection.Rising && !pfpt.OneStepBack || pfpt.Direction == PointAndFigureDataPoint.BoxDirection.Rising && pfpt.OneStepBack && box != pfpt.Low || pfpt.Direction == PointAndFigureDataPoint.BoxDirection.Falling && pfpt.OneStepBack && box == pfpt.High )
					{
						// A cross is two diagonals across a square of side 2 × boxsize centred on
						// the box. The circle below is inscribed in the same square.
						p.Graphics.DrawLine( xpen, tpos - boxsize, yoffset - boxsize, tpos + boxsize, yoffset + boxsize );
						p.Graphics.DrawLine( xpen, tpos - boxsize, yoffset + boxsize, tpos + boxsize, yoffset - boxsize );
					}
					else
					{
						p.Graphics.DrawEllipse( open, tpos - boxsize, yoffset - boxsize, boxsize * 2, boxsize * 2 );
					}
				}
			}
			else
			{
				Tracing.ErrorTrace( "BarStudy.RenderPointAndFigureBar(), DataPoint is not a point and figure type: {0}", bar.GetType() );
			}
		}

		/// <summary>
		/// Draws one brick as a rectangle between open and close, optionally with wicks. Rising
		/// means Close above Open and takes the "closing" pen, brush and rising fill; anything else
		/// takes the "opening" ones and the falling fill. Pencilled bricks are drawn with faded
		/// colours. live enables the extra wick drawn only for the last bar.
		/// </summary>
		private void RenderRenkoBar( PaintArgs p, IBarDataPoint bar, bool pencilled, bool live, float intervalwidth, float halfwidth, Pen openingpen, Pen closingpen, Brush openingbrush, Brush closingbrush )
		{
			if( pencilled )
			{
				var alpha = 255 * (100 - mPencilBarFadePercent) / 100;
				openingpen = mOutlineCandleSticks ? p.GC.GetPen( Color.FromArgb( alpha, mCandlestickOutlineColor ), mLineThickness ) : p.GC.GetPen( Color.FromArgb( alpha, openingpen.Color ), mLineThickness );
				closingpen = mOutlineCandleSticks ? p.GC.GetPen( Color.FromArgb( alpha, mCandlestickOutlineColor ), mLineThickness ) : p.GC.GetPen( Color.FromArgb( alpha, closingpen.Color ), mLineThickness );
				openingbrush = p.GC.GetBrush( Color.FromArgb( alpha, openingpen.Color ) );
				closingbrush = p.GC.GetBrush( Color.FromArgb( alpha, closingpen.Color ) );
			}

			var risefell = bar.Open < bar.Close;
			var pen = (risefell ? closingpen : openingpen);
			var brush = (risefell ? closingbrush : openingbrush);
			var candlesticktype = (risefell ? mFillUp : mFillDown);

			var tpos = (int) Math.Round( p.TimeScale.GetTimePosition( bar.Time ), 0 );
			// peakpos is the pixel of the larger of Open and Close, and basepos the pixel of the
			// smaller. Together they bound the brick body.
			var peakpos = (int) Math.Round( p.ValueScale.ValuePosition( Math.Max( bar.Open, bar.Close ) ), 0 );
			var basepos = (int) Math.Round( p.ValueScale.ValuePosition( Math.Min( bar.Open, bar.Close ) ), 0 );

			// The wick pair for a rising brick runs from basepos to the Low pixel, and for a
			// falling brick from the High pixel to peakpos. The second pair, drawn only for the
			// live bar, runs from the High pixel to peakpos when rising and from basepos to the
			// Low pixel when falling.
			var highpos = risefell ? basepos : (int) Math.Round( p.ValueScale.ValuePosition( bar.High ), 0 );
			var lowpos = risefell ? (int) Math.Round( p.ValueScale.ValuePosition( bar.Low ), 0 ) : peakpos;
			var openpos = !risefell ? basepos : (int) Math.Round( p.ValueScale.ValuePosition( bar.High ), 0 );
			var closepos = !risefell ? (int) Math.Round( p.ValueScale.ValuePosition( bar.Low ), 0 ) : peakpos;

			// Below half a pixel of half width, the brick collapses to a vertical line from peak
			// to base.
			if( halfwidth >= 0.5f )
			{
				if( mRenkoWicks )
				{
					// Each wick segment is drawn only when its first pixel is smaller than its
					// second, so zero-length wicks are skipped.
					if( highpos < lowpos )
						p.Graphics.DrawLine( pen, tpos, highpos, tpos, lowpos );
					if( live && openpos < closepos )
						p.Graphics.DrawLine( pen, tpos, openpos, tpos, closepos );
				}
				// The solid style fills before the outline is drawn, so the outline stays visible
				// over the fill.
				if( candlesticktype == CandlestickType.Solid )
					p.Graphics.FillRectangle( brush, tpos - halfwidth, peakpos, intervalwidth, basepos - peakpos );

				p.Graphics.DrawRectangle( pen, tpos - halfwidth, peakpos, intervalwidth, basepos - peakpos );
			}
			else
			{
				p.Graphics.DrawLine( pen, tpos, peakpos, tpos, basepos );
			}
		}

		/// <summary>
		/// Draws one bar at pixel positions the caller has already computed, and registers a hit
		/// region along its High–Low line. The Line style draws nothing here; line charts go
		/// through DrawLineChartPlot.
		/// </summary>
		private void RenderBar( Graphics g, Pen pen, Brush barbrush, BarType bartype, CandlestickType candlesticktype, float intervalwidth, float halfwidth, int tpos, int highpos, int lowpos, int openpos, int closepos )
		{
			if( bartype == DALLEDEX.T4Chart.BarType.CandleStick )
			{
				// #4919: not using numeric comparisons.
				if( candlesticktype == CandlestickType.None || Math.Abs( openpos - closepos ) < 1 )
				{
					g.DrawLine( pen, tpos, highpos, tpos, lowpos );
				}
				else
				{
					// Otherwise the wick is split around the body. With high 10, low 50, open 20
					// and close 40, the lines run 10–20 and 40–50, so nothing is drawn inside a
					// hollow body.
					var high = new Range<int>( highpos, lowpos );
					var low = new Range<int>( openpos, closepos );

					high = high.Normalized();
					low = low.Normalized();

					if( high.Start < low.Start )
						g.DrawLine( pen, tpos, high.Start, tpos, low.Start );

					if( low.End < high.End )
						g.DrawLine( pen, tpos, low.End, tpos, high.End );
				}
				RegisterObjectRegion( new LineRegion( tpos, highpos, tpos, lowpos ) );

				// #4919: not using numeric comparisons.
				if( Math.Abs( closepos - openpos ) >= 1f )
				{
					// 12.10.10 This fixese an issue with the rounding from int to float causing the
					// top of the thinner rectangle to leak through.
					if( openpos < closepos )
					{
						// The body is drawn from whichever of open and close has the smaller
						// pixel, so the rectangle height is always positive. A solid fill goes
						// first so the outline stays on top.
						if( candlesticktype == CandlestickType.Solid )
							g.FillRectangle( barbrush, tpos - halfwidth, openpos, intervalwidth, closepos - openpos );

						g.DrawRectangle( pen, tpos - halfwidth, openpos, intervalwidth, closepos - openpos );
					}
					else if( openpos > closepos )
					{
						if( candlesticktype == CandlestickType.Solid )
							g.FillRectangle( barbrush, tpos - halfwidth, closepos, intervalwidth, openpos - closepos );

						g.DrawRectangle( pen, tpos - halfwidth, closepos, intervalwidth, openpos - closepos );
					}
				}
				else
				{
					// A doji, with open and close within a pixel, becomes a horizontal tick across
					// the bar width, or a half-pixel vertical stub when the bar is too narrow.
					if( halfwidth >= 0.5f )
					{
						g.DrawLine( pen, tpos - halfwidth, closepos, tpos + halfwidth, closepos );
					}
					else
					{
						g.DrawLine( pen, tpos, closepos - 0.25f, tpos, closepos + 0.25f );
					}
				}
			}
			else if( bartype == DALLEDEX.T4Chart.BarType.OHLCBar )
			{
				g.DrawLine( pen, tpos, highpos, tpos, lowpos );

				// The open tick reaches right and the close tick reaches left into the vertical
				// line by about half the pen width, so thick pens leave no notch. A width of 3
				// gives 2 on the right and 1 on the left; a width of 1 gives 0.
				int rleftover = pen.Width > 1 ? (int) Math.Ceiling( pen.Width / 2.0 ) : 0;
				int lleftover = pen.Width > 1 ? (int) Math.Floor( pen.Width / 2.0 ) : 0;

				if( halfwidth >= 0.5f )
				{
					g.DrawLine( pen, tpos - halfwidth, openpos, tpos + rleftover, openpos );
					g.DrawLine( pen, tpos - lleftover, closepos, tpos + halfwidth, closepos );
				}
				else
				{
					// Narrow OHLC bars show only a stub at the close.
					g.DrawLine( pen, tpos, closepos - 0.25f, tpos, closepos + 0.25f );
				}

				RegisterObjectRegion( new LineRegion( tpos, highpos, tpos, lowpos ) );
			}
			else if( bartype == DALLEDEX.T4Chart.BarType.HLCBar )
			{
				g.DrawLine( pen, tpos, highpos, tpos, lowpos );

				if( halfwidth >= 0.5f )
				{
					// HLC bars have a close tick spanning both sides of the line.
					g.DrawLine( pen, tpos - halfwidth, closepos, tpos + halfwidth, closepos );
				}
				else
				{
					g.DrawLine( pen, tpos, closepos - 0.25f, tpos, closepos + 0.25f );
				}

				RegisterObjectRegion( new LineRegion( tpos, highpos, tpos, lowpos ) );
			}
		}

		/// <summary>
		/// Connects consecutive closes with line segments coloured by direction. The buffered pass
		/// draws every segment in range up to, but not into, the last bar. The unbuffered pass
		/// draws only the segment from the preceding bar to the last bar and registers it as a hit
		/// region. Pens are created here with round caps and disposed with the collection.
		/// </summary>
		private void DrawLineChartPlot( PaintArgs p )
		{
			// Bail out if the plot range is empty or we don't have any data
			if( p.PlotRange.IsEmpty )
				return;
			if( p.PlotRange.IsEmpty || BarData.Count == 0 )
				return;

			// Save the graphics state and set smooth it.
			GraphicsState state = p.Graphics.Save();

			using( var disposables = new DisposableCollection() )
			{
				var downpen = new Pen( mColorDown, mLineThickness );
				downpen.EndCap = System.Drawing.Drawing2D.LineCap.Round;
				downpen.StartCap = System.Drawing.Drawing2D.LineCap.Round;
				disposables.Add( downpen );

				var uppen = new Pen( mColorUp, mLineThickness );
				uppen.EndCap = System.Drawing.Drawing2D.LineCap.Round;
				uppen.StartCap = System.Drawing.Drawing2D.LineCap.Round;
				disposables.Add( uppen );

				var downbrush = new SolidBrush( mColorDown );
				disposables.Add( downbrush );

				var upbrush = new SolidBrush( mColorUp );
				disposables.Add( upbrush );

				// Point.Empty, (0, 0), marks that no previous point exists yet, so the first bar
				// in range only sets the start.
				var ptprev = Point.Empty;
				var lastpoint = BarData.GetLastBar();
				if( p.IsBuffered )
				{
					foreach( var pt in BarData.PointsBetween( p.PlotRange ) )
					{
						if( pt == lastpoint )
							break;

						int pos = (int) Math.Round( p.TimeScale.GetTimePosition( pt.Time ), 0 );
						int ypos = (int) Math.Round( p.ValueScale.ValuePosition( pt.Close ), 0 );
						Point ptnow = new Point( pos, ypos );
						if( ptprev != Point.Empty )
						{
							// A segment whose end has the larger y pixel uses the falling pen.
							var linepen = (ptprev.Y < ptnow.Y ? downpen : uppen);
							p.Graphics.DrawLine( linepen, ptprev, ptnow );
						}
						ptprev = ptnow;
					}
				}
				else
				{
					// Without a preceding bar there is no segment to draw for the last bar.
					var prevpoint = BarData.GetPreceedingItem( lastpoint.Time );
					if( prevpoint != null )
					{
						var tpair = new TimeRange( prevpoint.Time, lastpoint.Time );
						// The segment is drawn when its time span touches the plot range, even if
						// only one end is visible.
						if( p.PlotRange.Intersects( tpair ) )
						{
							// Here direction is judged from prices rather than pixels: a drop in
							// close picks the falling pen.
							var linepen = prevpoint.Close > lastpoint.Close ? downpen : uppen;

							int tpos1 = (int) Math.Round( p.TimeScale.GetTimePosition( prevpoint.Time ), 0 );
							int tpos2 = (int) Math.Round( p.TimeScale.GetTimePosition( lastpoint.Time ), 0 );

							int ypos1 = (int) Math.Round( p.ValueScale.ValuePosition( prevpoint.Close ), 0 );
							int ypos2 = (int) Math.Round( p.ValueScale.ValuePosition( lastpoint.Close ), 0 );

							p.Graphics.DrawLine( linepen, tpos1, ypos1, tpos2, ypos2 );

							RegisterObjectRegion( new LineRegion( tpos1, ypos1, tpos2, ypos2 ) );
						}
					}
				}
			}

			// Restore the graphics state to smooth text
			p.Graphics.Restore( state );
		}
		
		/// <summary>
		/// Draws each settlement in the plot range as a horizontal line at its price, in the
		/// chart's settlement colour at alpha 155. Each line runs until the next settlement's time.
		/// </summary>
		private void DrawSettlementPrices( PaintArgs p )
		{
			if( p.PlotRange.IsEmpty )
				return;

			// Save the graphics state and set smooth it.
			GraphicsState state = p.Graphics.Save();

			try
			{
				using( var disposables = new DisposableCollection() )
				{
					var linecolor = System.Drawing.Color.FromArgb( 155, Chart.ChartProperties.SettlementColor );

					var pen = new Pen( linecolor, mLineThickness );
					disposables.Add( pen );

					var brush = new SolidBrush( linecolor );
					disposables.Add( brush );

					var hitPoints = new List<Settlement>();
					// Settlements are gathered first so each line can end at the following one's
					// time.
					foreach( var pt in BarData.Settlements.PointsBetween( p.PlotRange ) )
					{
						// add all hits in the range to a start list, this way we can calculate the end point based on the next hit
						hitPoints.Add( pt );
					}

					for( int h = 0; h < hitPoints.Count; h++ )
					{
						Settlement pt = hitPoints[ h ];
						int ypos = (int) Math.Round( p.ValueScale.ValuePosition( pt.Price ), 0 );
						int tpos1 = (int) Math.Round( p.TimeScale.GetTimePosition( pt.Time ), 0 );

						// settlements can end with the bar, #4508
						int tpos2 = tpos1;
						if( h == hitPoints.Count - 1 ) // last hit in range
						{
							Settlement next = BarData.Settlements.GetNextItem( pt.Time );
							// settlements should extend until the next settlement even if its not in the visible range, #4255
							if( null != next )
							{
								tpos2 = (int) Math.Round( p.TimeScale.GetTimePosition( next.Time ), 0 );
							}
							else
							{
								// there is no more settlements, but what about the last bar, #4558
								IBarDataPoint lpt = BarData.GetLastBar();
								if( lpt != null && lpt.Time > pt.Time )
									tpos2 = (int) Math.Round( p.TimeScale.GetTimePosition( lpt.Time ), 0 );
								else
									tpos2 = tpos1 + 20;
							}
						}
						else // extend to next hit in range
						{
							tpos2 = (int) Math.Round( p.TimeScale.GetTimePosition( hitPoints[ h + 1 ].Time ), 0 );
						}
						p.Graphics.DrawLine( pen, tpos1, ypos, tpos2, ypos );
					}
				}
			}
			catch( Exception ex )
			{
				Tracing.ErrorTrace( "BarStudy.DrawSettlementPrices(), Render failed. {0}", ex );
			}
			finally
			{
				// Restore the graphics state to smooth text
				p.Graphics.Restore( state );
			}
		}

		#endregion

		#region IConfigurable2 Members

		/// <summary>
		/// ObjectName, ObjectId, Category and ConfigCategory identify this study to the
		/// configuration system, using the study's name and id and its panel's category.
		/// </summary>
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

		/// <summary>
		/// Returns true to hide a property from configuration. The rules are checked in order and
		/// the first that returns decides. For Renko, for example, the candlestick fill styles pass
		/// the first rule, but FillBasis is then hidden by the Renko and point-and-figure rule.
		/// </summary>
		public bool FilterProperty( string propertyname )
		{
			// Fill styles apply only to candlestick Bar charts, Heiken Ashi and Renko.
			if( propertyname == "RisingCandlestickType" || propertyname == "FallingCandlestickType" || propertyname == "FillBasis" )
			{
				if( mChartType != ChartType.Bar && mChartType != ChartType.HeikenAshi && mChartType != ChartType.Renko )
					return true;

				if( mChartType == ChartType.Bar && mBarType != DALLEDEX.T4Chart.BarType.CandleStick )
					return true;
			}

			// only tick and volume based bar charts get this property
			if( propertyname == "BreakOnTradingDay" )
			{
				// Shown only for Bar charts built on tick or volume intervals.
				if( mChartType != ChartType.Bar || (this.BarInterval.Interval != ChartInterval.Tick && this.BarInterval.Interval != ChartInterval.Volume) )
					return true;
			}

			// only show price bar base price in tick, range, renko, pnf, volume
			if( propertyname == "BarBasePrice" )
			{
				// Hidden for time-based and volume intervals, matching where the BarBasePrice
				// setter applies the price.
				if( BarInterval.IsTimeBased || BarInterval.Interval == ChartInterval.Volume )
					return true;
			}

			// renko/pnf don't have a fill
			if( (mChartType == ChartType.Renko || mChartType == ChartType.PointAndFigure) && (propertyname == "FillBasis" || propertyname == "ColorBasis")  )
			{
				return true;
			}

			// meaningless for renko and point and figure, instead of bar size these have price type, renko brick size, or box size and reversal size,
			// which are contained on the main toolbar
			if( ( mChartType == ChartType.Renko || mChartType == ChartType.PointAndFigure) && propertyname == "BarSize" )
			{
				return true;
			}

			// Renko-only settings are hidden for every other family. The next rule also hides the
			// price type when the base interval is a single tick.
			if( mChartType != ChartType.Renko && (propertyname == "RenkoBrickSize" || propertyname == "RenkoPriceType" || propertyname == "RenkoBaseInterval" || propertyname == "RenkoWicks") )
			{
				return true;
			}

			// price type doesn't make sense with price based bars...
			if( mChartType == ChartType.Renko && propertyname == "RenkoPriceType" && mRenkoBaseInterval.Equals( BarInterval.OneTick ) )
			{
				return true;
			}

			// pnf study
			if( mChartType != ChartType.PointAndFigure && (propertyname == "PointAndFigureBoxSize" || propertyname == "PointAndFigurePriceType" || propertyname == "PointAndFigureReversalSize" || propertyname == "PointAndFigureBaseInterval") )
			{
				// The point-and-figure settings get the same treatment as the Renko ones.
				return true;
			}

			// price type doesn't make sense with price based bars...
			if( mChartType == ChartType.PointAndFigure && propertyname == "PointAndFigurePriceType" && mPointAndFigureBaseInterval.Equals( BarInterval.OneTick ) )
			{
				return true;
			}

			// 05.10.10 this only makes sense with time based bars, if the basebar is by time
			if( propertyname == "PencilBarFadePercent" )
			{
				// The fade is offered only for Renko and point and figure built on a base interval
				// other than a single tick.
				if( mChartType != ChartType.Renko && mChartType != ChartType.PointAndFigure )
					return true;
				else
				{
					if( mChartType == ChartType.Renko && mRenkoBaseInterval.Equals( BarInterval.OneTick ) )
						return true;
					if( mChartType == ChartType.PointAndFigure && mPointAndFigureBaseInterval.Equals( BarInterval.OneTick ) )
						return true;
				}
			}

			// 30.10.08 - Added close with settlement, #2487, CloseWithSettlement only makes sense with time-based bars
			if( propertyname == "CloseWithSettlement" )
			{
				// Shown only for time-based intervals.
				if( BarInterval.IsTimeBased )
					return false;
				else
					return true;
			}

			if( propertyname == "AlignToSession" )
			{
				// Returns here for AlignToSession, hiding it for intervals that are not
				// time-based.
				return !BarInterval.IsTimeBased;
			}

			if( propertyname == "OutlineCandlesticks" )
			{
				// Outline options are shown for candlestick, Heiken Ashi and Renko; the outline
				// colour also needs outlining switched on.
				if( !(BarType != BarChartType.CandleStick && BarType != BarChartType.HeikenAshi) || BarType == BarChartType.Renko )
					return false;
				else
					return true;
			}

			if( propertyname == "CandlestickOutlineColor" )
			{
				if( mOutlineCandleSticks && (!(BarType != BarChartType.CandleStick && BarType != BarChartType.HeikenAshi) || BarType == BarChartType.Renko) )
					return false;
				else
					return true;
			}

			if( propertyname == "DisplayOpenSummary" )
			{
				// Open and close summaries are hidden for point and figure.
				if( mChartType == ChartType.PointAndFigure )
					return true;
				else
					return false;
			}

			if( propertyname == "DisplayCloseSummary" )
			{
				if( mChartType == ChartType.PointAndFigure )
					return true;
				else
					return false;
			}

			if( propertyname == "AlignToSession" )
				return mSessionTimeRange.IsEmpty;

			return false;
		}

		/// <summary>
		/// The per-field summary options are greyed out while summaries are off. Any other property
		/// is enabled unless the base study reports it as restricted.
		/// </summary>
		public bool IsEnabled( string propertyname )
		{
			if( propertyname == "ArrangeSummariesVertically" )
				return mDisplaySummaries;

			if( propertyname == "DisplayOpenSummary" )
				return mDisplaySummaries;

			if( propertyname == "DisplayHighSummary" )
				return mDisplaySummaries;

			if( propertyname == "DisplayLowSummary" )
				return mDisplaySummaries;

			if( propertyname == "DisplayCloseSummary" )
				return mDisplaySummaries;

			if( propertyname == "DisplayHighLowRangeSummary" )
				return mDisplaySummaries;

			return !IsPropertyRestricted( propertyname );
		}

		#endregion

		#region IDataProvider Members

		/// <summary>
		/// The study's bar series is the data source, and its definition describes it, for
		/// IDataProvider consumers.
		/// </summary>
		public DataDefinition DataDefinition
		{
			get { return BarData.DataDefinition; }
		}

		public IDataSource Data
		{
			get { return BarData; }
		}

		#endregion
	}

	#endregion
}
