/*
 * Computes a fast stochastic oscillator from the chart's bars and paints its %K and %D lines in a
 * separate panel on a fixed 0–100 scale. ComputeStudy walks the bars in order and keeps rolling
 * queues: highs and lows over Periods, raw K over KSmoothingPeriods, and smoothed K over
 * DSmoothingPeriods. It appends one STOValue per bar to mData. OnUpdateStudy resumes from the last
 * stored point, while OnRecomputeStudy clears and rebuilds, as does any change to a period
 * setting. mData is also exposed as an IDataProvider source, and its update events are re-raised
 * through DataSourceUpdated.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.Scales;

namespace DALLEDEX.T4Chart.Studies
{
	[Study("Fast STO", "Fast Stochastic Oscillator", StudyType.Indicator, StudyCategory.Oscillator, Description="A fast stochastic oscillator.", Enabled=true)]
	[Configurable("Fast STO", "Fast Stochastic Oscillator", UserDefaults=true)]
	[ChartTypeSupported(ChartType.Renko, true)]
	[ChartTypeSupported(ChartType.PointAndFigure, true)]
	[SupportsPiggyback("PiggybackMA")]
	class FastStochasticOscillatorStudy : Study, IDataProvider
	{
		/// <summary>
		/// Shared by every instance; its two fields are registered once in the static constructor.
		/// </summary>
		private static readonly DataDefinition DataDef = new DataDefinition( "STO", typeof(STOValue));
		static FastStochasticOscillatorStudy()
		{
			// Exports K, the smoothed %K, rather than KFast, together with D. Both are marked as
			// non-price values because they lie on the oscillator's 0–100 scale.
			DataDef.AddDataField( new DataField<STOValue,double>( "STOk", v=>v.K, isValueField:true, fieldFormat:"{0:N2}", priceField:false) );
			DataDef.AddDataField( new DataField<STOValue,double>( "STOd", v=>v.D, isValueField:true, fieldFormat:"{0:N2}", priceField:false) );
		}
		
		/// <summary>
		/// These window lengths set the queue sizes in ComputeStudy. With the defaults 14/1/3, K
		/// equals the raw fast K because a one-period average is the value itself.
		/// </summary>
		private int mPeriods = 14;
		private int mKSmoothing = 1;
		private int mDSmoothing = 3;
		[PropertyConfig( "Display Summary", "Whether to display the summary information for this study or not.", CustomGroup="Summaries")]
		[DefaultValue(true)]
		public bool DisplaySummary { get; set; } = true;

		[PropertyConfig( "Arrange Vertically", "Whether to display the summaries vertically or on a single line.", CustomGroup="Summaries")]
		[DefaultValue(true)]
		public bool ArrangeSummariesVertically { get; set; } = true;

		[PropertyConfig( "Display %K Value", "Display the oscillator value.", CustomGroup="Summaries")]
		[DefaultValue(true)]
		public bool DisplayPctKSummary { get; set; } = true;

		[PropertyConfig( "Display %D Value", "Display the oscillator value.", CustomGroup="Summaries")]
		[DefaultValue(true)]
		public bool DisplayPctDSummary { get; set; } = true;

		private Color mKLineColor = Color.Black;
		
		private Color mDLineColor = Color.Red;
		
		private int mLineThickness = 1;
		
		/// <summary>
		/// Holds the computed points, read by summaries, painting, GetTimeRange and external data
		/// consumers.
		/// </summary>
		private DataSeries< STOValue > mData = new DataSeries< STOValue>();


		/// <summary>
		/// Both constructors hook mData's update event so that consumers of this provider are
		/// notified when the series changes.
		/// </summary>
		public FastStochasticOscillatorStudy( ChartPanel chart, BarInterval interval, IMarket market, String restoreID)
		: base(chart, interval, market, restoreID, "Fast STO")
		{ mData.DataSourceUpdated += (sender,e)=>this.OnDataSourceUpdated(e); }

		public FastStochasticOscillatorStudy( BarDataSeries series )
		: base(series) 
		{ mData.DataSourceUpdated += (sender,e)=>this.OnDataSourceUpdated(e); }
		
		#region IDataProvider
		/// <summary>
		/// A failing subscriber is traced rather than allowed to break the series update that
		/// raised the event.
		/// </summary>
		private void OnDataSourceUpdated( DataSeriesUpdatedEventArgs e )
		{
			if( DataSourceUpdated != null ) {
				try{ DataSourceUpdated( this, e ); } 
				catch( Exception ex ){ Tracing.ErrorTrace("FastStochasticOscillatorStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex ); }
			}
		}
		#endregion


		#region Configurable Properties

		[RequiresRole(UserRole.Standard)]
		[PropertyConfig( "Bar Interval", "Bar size for this study.", Restorable=false)]
		[ DefaultOverridable(false) ]
		public BarInterval BarSize { get { return base.BarInterval; } set { base.BarInterval = value; } }

		[PropertyConfig( "Custom Label", "Custom label for this study.")]
		[DefaultValue("Fast STO")]
		[ DefaultOverridable(false) ]
		public string Label { get { return base.CustomLabel; } set { if( value == string.Empty ) value = "Fast STO"; base.CustomLabel = value; this.OnConfigChanged(); } }

		[PropertyConfig( "Periods", "The number of periods to use in computing the stochastics.", MinValue=1, MaxValue=10000)]
		[DefaultValue(14)]
		public int Periods { get { return mPeriods; } set { bool reinit = (mPeriods != value); 
			mPeriods = value;
			
			if( reinit ) this.RecomputeStudy(); this.OnConfigChanged();
		} }

		[PropertyConfig( "K Smoothing Periods", "The number of periods to smooth the K value.", MinValue=1, MaxValue=10000)]
		[DefaultValue(1)]
		public int KSmoothingPeriods { get { return mKSmoothing; } set { bool reinit = (mKSmoothing != value); 
			mKSmoothing = value;
			
			if( reinit ) this.RecomputeStudy(); this.OnConfigChanged();
		} }

		[PropertyConfig( "D Smoothing Periods", "The number of periods to smooth the D value..", MinValue=1, MaxValue=10000)]
		[DefaultValue(3)]
		public int DSmoothingPeriods { get { return mDSmoothing; } set { bool reinit = (mDSmoothing != value); 
			mDSmoothing = value;
			
			if( reinit ) this.RecomputeStudy(); this.OnConfigChanged();
		} }
		
		[PropertyConfig( "K Line Color", "The color to draw the K line of this study.")]
		[DefaultValue(typeof(Color),"Black")]
		public Color KLineColor { get { return mKLineColor; } set { mKLineColor = value; } }
		
		[PropertyConfig( "D Line Color", "The color to draw the D line of this study.")]
		[DefaultValue(typeof(Color),"Red")]
		public Color DLineColor { get { return mDLineColor; } set { mDLineColor = value; } }
		
		[PropertyConfig( "Line Thickness", "The thickness of the line.", MinValue=0, MaxValue=7 )]
		[DefaultValue(1)]
		public int LineThickness { get { return mLineThickness; } set { mLineThickness = value; } }
		#endregion

		#region Configurable Overrides

		public override string Id { get { return UniqueId.ToString(); } }

		public override string StudyName { get { 
				// With the defaults this gives, for example, "Fast STO (14,1,3)".
				return string.Format( "{0} ({1},{2},{3})", this.Label, mPeriods, mKSmoothing, mDSmoothing );
			}
		}
		
		/// <summary>
		/// A time of DateTime.MaxValue means the newest point; any other time picks the stored
		/// point nearest to it.
		/// </summary>
		public override List<Summary> GetSummaries(DateTime time, double? value, bool forceNoVertical) 
		{  List<Summary> ret = new List<Summary>();
		
			if( !DisplaySummary ) return ret;
		
			// With no data yet, only the name is shown, in the K colour.
			if( mData.Count == 0 ) {
				ret.Add( new Summary( SummaryIcon.Line, this.StudyName, KLineColor) );
			}
			else {
				STOValue v = null;
				if( time != DateTime.MaxValue )
					v = mData.GetNearestItem(time);
				else
					v = mData.GetLastItem();

				// The vertical layout gives %K and %D their own entries, with %D in the D colour.
				// Values that are not yet available print as -1.00, because the series stores -1
				// for them.
				if( this.ArrangeSummariesVertically && !forceNoVertical ) {
					if( DisplayPctKSummary )
						ret.Add( new Summary( SummaryIcon.Line, string.Format("{0} %K: {1:N2}", this.StudyName, v.K), mKLineColor) );
					else
						ret.Add( new Summary( SummaryIcon.Line, this.StudyName, mKLineColor ) );
					if( DisplayPctDSummary )
					ret.Add( new Summary( SummaryIcon.Line, string.Format( "%D: {0:N2}", v.D ), mDLineColor) );
				}
				else {
					// The single-line layout joins the enabled parts into one entry in the K
					// colour, or shows just the name if both parts are off.
					List<String> parts = new List<string>();
					if( DisplayPctKSummary ) parts.Add( string.Format("%K: {0:N2}", v.K) );
					if( DisplayPctDSummary ) parts.Add( string.Format("%D: {0:N2}", v.D) );
					if( parts.Count > 0 ) {
						ret.Add( new Summary( SummaryIcon.Line, this.StudyName + " " + string.Join(" ", parts), mKLineColor ) ); 
					}
					else {
						ret.Add( new Summary( SummaryIcon.Line, this.StudyName, mKLineColor ) ); 
					}
				}
			}

			return ret; 
		}
		
		public override StudyPosition DefaultPosition { get { return StudyPosition.Separate; } }
		
		public override IValueScale CreateValueScale() 
		{
			ValueScaleOptions opt = new ValueScaleOptions();
			// default behavior - scale is fixed.
			opt.BehaviorOptions |= ScaleBehavior.ScaleTight;

			ValueScale scl = new ValueScale( Panel, opt );
			return scl;
		}

		public override Range<double> GetScaleValueRange( TimeRange range )
		{
			// The requested time range is ignored; the scale always spans 0 to 100.
			return new Range<double>( 0, 100.0 );
		}

		public override TimeRange GetTimeRange() { return mData.SeriesTimeRange; }

		/// <summary>
		/// Reports the lookback window as the number of preceding intervals the study needs.
		/// </summary>
		public override int PreceedingIntervals { get { return Periods; } }

		protected override void OnUpdateStudy() 
		{
			// With nothing stored yet, the study computes from the first bar.
			if( mData.Count == 0 ) {
				ComputeStudy(null);
			}
			else {
				BarDataSeries bars = this.BarData;
				STOValue startpt = null;
				if( bars != null ) {
					// Stored points later than the base bar's time are removed so they are
					// computed again from current bars.
					IBarDataPoint pt = bars.GetExData("BaseDataPoint") as IBarDataPoint;
					if( pt != null ) {
						STOValue v = mData.GetLastItem();
						
						// unfortunately we don't always get everything all @ onec or in the right order. 	
						while( v != null && v.Time > pt.Time ) {
							mData.RemoveDataPoint(v);
							v = mData.GetLastItem();
						}
						
						startpt = v;
					}
				}
				
				// This also covers the case where no base point is available. If every stored
				// point was removed, it yields null and computation starts over from bar 0.
				if( startpt == null ) startpt = mData.GetLastItem();
				// The loop starts at startpt's own index, so that bar's value is computed again.
				ComputeStudy(startpt);
			}
		}
		
		protected override void OnRecomputeStudy( ) { 
			// A full rebuild clears first so that no points from the old settings remain.
			mData.Clear(); 
			ComputeStudy(null);
		}
		
		public override void Paint( PaintArgs p )
		{
			DrawChartPlot( p );
		}

		protected override void OnResetStudy() 
		{
			// Reset only empties the series; values return on the next compute.
			mData.Clear();
		}
		#endregion
		
		public string ObjectName { get { return this.StudyName; } }
		public string ObjectId { get { return this.Id; } }
		public string Category { get { return this.Panel.Category; } }
		public IConfigCategory ConfigCategory { get { return this.Panel.ConfigCategory; } }
		public bool FilterProperty(string propertyname) { return this.IsPropertyFiltered(propertyname); }
		public bool IsEnabled(string propertyname) 
		{ 
			// The %K and %D summary toggles are usable only while summaries are displayed at all.
			if( propertyname == "DisplayPctKSummary" ||
			    propertyname == "DisplayPctDSummary") {
			    return this.DisplaySummary;
			}
			
			return this.IsPropertyEnabled(propertyname); 
		}
		#region IDataProvider
		public event EventHandler< DataSeriesUpdatedEventArgs > DataSourceUpdated;
		public DataDefinition DataDefinition { get {  return DataDef; } }
		public IDataSource Data { get { return mData; } }

		public DataSeries<STOValue> DataSeries { get { return mData; } }
		#endregion
		
		#region Drawing History/Realtime Plot
		private void DrawChartPlot( PaintArgs p ) 
		{
			// A buffered pass redraws every visible segment, so old hit regions are dropped before
			// the segments re-register.
			if( p.IsBuffered ) {
				this.ClearHitCache();
			}
			
			if( p.PlotRange.IsEmpty || mData.Count == 0 ) return;
			
			// The graphics state is restored in finally, so nothing set while drawing leaks to
			// other painters, even after an error.
			GraphicsState savedGraphicsState = p.Graphics.Save();
			try 
			{
				// Pens are added to the collection and disposed with it.
				using( DisposableCollection disposables = new DisposableCollection()) 
				{
					Pen kpen = new Pen( this.KLineColor, (float)this.mLineThickness );
					kpen.EndCap = LineCap.Round;
					disposables.Add(kpen);

					Pen dpen = new Pen( this.DLineColor, (float)this.mLineThickness );
					dpen.EndCap = LineCap.Round;
					disposables.Add( dpen );
					
					Pen zonepen = new Pen( System.Drawing.Color.DarkGray );
					zonepen.DashStyle = DashStyle.Dash;
					disposables.Add(zonepen);
					
					STOValue lastpt = null;
					// prevpt is the newest point. The buffered pass stops before reaching it, and
					// the unbuffered pass draws the segment ending there.
					STOValue prevpt = mData.GetLastItem();

					if( p.IsBuffered ) {
						// Reference lines at 20, 50 (dashed) and 80 are drawn only in the buffered
						// pass.
						int y20 = (int) Math.Round( (double)p.ValueScale.ValuePosition(20), 0 );
						int y50 = (int) Math.Round( (double)p.ValueScale.ValuePosition(50), 0 );
						int y80 = (int) Math.Round( (double)p.ValueScale.ValuePosition(80), 0 );
						
						p.Graphics.DrawLine( Pens.DarkGray, p.PlotRect.Left, y20, p.PlotRect.Right, y20 );
						p.Graphics.DrawLine( zonepen, p.PlotRect.Left, y50, p.PlotRect.Right, y50 );
						p.Graphics.DrawLine( Pens.DarkGray, p.PlotRect.Left, y80, p.PlotRect.Right, y80 );

						// Consecutive visible points form segments, with lastpt as each segment's
						// start.
						foreach( STOValue v in this.mData.PointsBetween(p.PlotRange) ) {
							if( v == prevpt ) break;
							
							if( lastpt == null ) 
								lastpt = v; 
							else {
								// A segment is skipped when its start value is -1, meaning the
								// smoothing window was not yet full. D is drawn before K, so the K
								// line lies on top.
								if( lastpt.D >= 0 ) {
									int tpos1 = (int) Math.Round( (double)p.TimeScale.GetTimePosition( lastpt.Time ), 0 );
									int tpos2 = (int) Math.Round( (double)p.TimeScale.GetTimePosition( v.Time ), 0 );
									int vpos1 = (int) Math.Round( (double)p.ValueScale.ValuePosition( lastpt.D ), 0 );
									int vpos2 = (int) Math.Round( (double)p.ValueScale.ValuePosition( v.D ), 0 );
									p.Graphics.DrawLine( dpen, tpos1, vpos1, tpos2, vpos2 );
									this.RegisterObjectRegion( new LineRegion( tpos1, vpos1, tpos2, vpos2 ) );
								}
								
								if( lastpt.K >= 0 ) {
									int tpos1 = (int) Math.Round( (double)p.TimeScale.GetTimePosition( lastpt.Time ), 0 );
									int tpos2 = (int) Math.Round( (double)p.TimeScale.GetTimePosition( v.Time ), 0 );
									int vpos1 = (int) Math.Round( (double)p.ValueScale.ValuePosition( lastpt.K ), 0 );
									int vpos2 = (int) Math.Round( (double)p.ValueScale.ValuePosition( v.K ), 0 );
									p.Graphics.DrawLine( kpen, tpos1, vpos1, tpos2, vpos2 );
									this.RegisterObjectRegion( new LineRegion( tpos1, vpos1, tpos2, vpos2 ) );
								}
								
								lastpt = v; 
							}
						}
					}
					else {
						// The unbuffered pass draws only the segment from the point before the
						// newest to the newest. It draws it only when that segment's time span
						// intersects the plot range. prevpt cannot be null here, because empty
						// data returned earlier.
						lastpt = mData.GetPreceedingItem(prevpt.Time);
						
						if( lastpt != null ) {
							TimeRange range = new TimeRange(lastpt.Time, prevpt.Time );
							
							if( p.PlotRange.Intersects( range ) ) {
								if(lastpt.D >= 0 ) {
									int tpos1 = (int) Math.Round( (double)p.TimeScale.GetTimePosition( lastpt.Time ), 0 );
									int tpos2 = (int) Math.Round( (double)p.TimeScale.GetTimePosition( prevpt.Time ), 0 );
									int vpos1 = (int) Math.Round( (double)p.ValueScale.ValuePosition( lastpt.D ), 0 );
									int vpos2 = (int) Math.Round( (double)p.ValueScale.ValuePosition( prevpt.D ), 0 );
									p.Graphics.DrawLine( dpen, tpos1, vpos1, tpos2, vpos2 );
									this.RegisterObjectRegion( new LineRegion( tpos1, vpos1, tpos2, vpos2 ) );
								}
								
								if(lastpt.K >= 0) {
									int tpos1 = (int) Math.Round( (double)p.TimeScale.GetTimePosition( lastpt.Time ), 0 );
									int tpos2 = (int) Math.Round( (double)p.TimeScale.GetTimePosition( prevpt.Time ), 0 );
									int vpos1 = (int) Math.Round( (double)p.ValueScale.ValuePosition( lastpt.K ), 0 );
									int vpos2 = (int) Math.Round( (double)p.ValueScale.ValuePosition( prevpt.K ), 0 );
									p.Graphics.DrawLine( kpen, tpos1, vpos1, tpos2, vpos2 );
									this.RegisterObjectRegion( new LineRegion( tpos1, vpos1, tpos2, vpos2 ) );
								}
								
								// handle last bar overlay
								if( !this.BarInterval.Equals( p.ChartInterval ) &&
									p.LastBarTime > prevpt.Time ) {
									// When the study's interval differs from the chart's and the
									// chart has a later bar, the latest values extend as flat
									// lines to that bar's time.
									if( prevpt.D >= 0 ) {
										int tpos1 = (int) Math.Round( (double)p.TimeScale.GetTimePosition( prevpt.Time ), 0 );
										int tpos2 = (int) Math.Round( (double)p.TimeScale.GetTimePosition( p.LastBarTime ), 0 );
										int vpos1 = (int) Math.Round( (double)p.ValueScale.ValuePosition( prevpt.D ), 0 );
										int vpos2 = (int) Math.Round( (double)p.ValueScale.ValuePosition( prevpt.D ), 0 );
										p.Graphics.DrawLine( dpen, tpos1, vpos1, tpos2, vpos2 );
										this.RegisterObjectRegion( new LineRegion( tpos1, vpos1, tpos2, vpos2 ) );
									}
									
									if( prevpt.K >= 0 ) {
										int tpos1 = (int) Math.Round( (double)p.TimeScale.GetTimePosition( prevpt.Time ), 0 );
										int tpos2 = (int) Math.Round( (double)p.TimeScale.GetTimePosition( p.LastBarTime ), 0 );
										int vpos1 = (int) Math.Round( (double)p.ValueScale.ValuePosition( prevpt.K ), 0 );
										int vpos2 = (int) Math.Round( (double)p.ValueScale.ValuePosition( prevpt.K ), 0 );
										p.Graphics.DrawLine( kpen, tpos1, vpos1, tpos2, vpos2 );
										this.RegisterObjectRegion( new LineRegion( tpos1, vpos1, tpos2, vpos2 ) );
									}
								}
							}
						}
					}
				}
			} 
			catch( Exception e ) { Tracing.ErrorTrace( "FastStochasticOscillatorStudy.DrawChartPlot(), Render error. {0}", e ); }
			finally {
				p.Graphics.Restore( savedGraphicsState );
			}
		} 
		#endregion
		
		# region STO computation
		/// <summary>
		/// An immutable per-bar result. KFast is the raw value, K the smoothed %K and D the
		/// smoothed K. A value of -1 means the value is not yet available. DataIndex is the bar
		/// index, which ComputeStudy uses to resume.
		/// </summary>
		public class STOValue : IDataPointValue, IDataSourceValue
		{
			private readonly DateTime mTime;
			public readonly double KFast;
			public readonly double K = -1;
			public readonly double D = -1;
			public readonly int DataIndex;
			
			public STOValue( DateTime time, double kfast, double k, double d, int idx )
			{
				mTime = time;
				KFast = kfast;
				K = k;
				D = d;
				DataIndex = idx;
			}
			
			/// <summary>
			/// K is the value reported as this point's main value.
			/// </summary>
			public double Value { get { return K; } }
			public DateTime Time { get { return mTime; } }
			
			/// <summary>
			/// Through IDataSourceValue, the whole record is exposed rather than a single number.
			/// </summary>
			object IDataSourceValue.Value { get { return this; } }
		}
		
		private void ComputeStudy( STOValue startpt )
		{
			int startIdx = 0;
			// kh and kl hold the last Periods highs and lows. ksm holds raw K values for K
			// smoothing, and dsm holds smoothed K values for D.
			Queue kh = new Queue();
			Queue kl = new Queue();
			
			Queue ksm = new Queue();
			Queue dsm = new Queue();
			
			// The batch is closed in finally even on error. Exceptions are traced, and the points
			// computed before the failure are kept.
			mData.BeginUpdate();
			try {
				if( startpt != null ) {
					startIdx = startpt.DataIndex;
					// Replay enough history to refill every queue. With 14/1/3 and startIdx 100,
					// bars 87 to 99 are replayed, and bar 100 then brings the highs and lows to
					// 14.
					int lastSmIdx = Math.Max( mPeriods, Math.Max( mKSmoothing, mDSmoothing ) );
					for( int i = Math.Max(0, startIdx - lastSmIdx + 1 ); i < startIdx; i++ ) {
						IBarDataPoint bar = BarData[i];
						kh.Enqueue( bar.High );
						kl.Enqueue( bar.Low );

						// The smoothing queues are refilled from stored results rather than
						// recomputed. The D queue takes only K values that were available, that
						// is, not -1.
						STOValue val = mData[bar.Time] as STOValue;
						if( val != null ) {
							ksm.Enqueue( val.KFast );
							if( ksm.Count > mKSmoothing ) ksm.Dequeue();
							if( val.K >= 0 ) {
								dsm.Enqueue( val.K );
								if( dsm.Count > mDSmoothing ) dsm.Dequeue();
							}
						}
					}
				}
				
				// Each bar is pushed into the high/low window, which is then trimmed to Periods.
				for( int i = startIdx; i < BarData.Count; i++ ) {
					IBarDataPoint bar = BarData[i];
					kh.Enqueue( bar.High );
					kl.Enqueue( bar.Low );
					while( kh.Count > mPeriods ) 
					{
						kh.Dequeue();
						kl.Dequeue();
					}
					
					// A point is only produced once the window is full, so the first one is at
					// index Periods-1, index 13 with defaults.
					if( kh.Count == mPeriods ) {
						double maxHigh = (double)kh.Peek();
						foreach( double h in kh ) { maxHigh = Math.Max( maxHigh, h ); }
						double minLow = (double)kl.Peek();
						foreach( double l in kl ) { minLow = Math.Min( minLow, l ); }
						// A flat window, where high equals low, gives 50 to avoid dividing by
						// zero.
						double K = 50.0;
						
						if( maxHigh != minLow ) {
							// Example: a window high of 110, low of 100 and close of 107 give K =
							// 100 × 7 / 10 = 70.
							K = 100 * ((bar.Close - minLow)/(maxHigh-minLow));
						}
						
						// first stage smoothed K
						ksm.Enqueue( K );
						while( ksm.Count > mKSmoothing ) ksm.Dequeue();

						// if we've hit the kSmoothing period than compute D
						
						if( ksm.Count == mKSmoothing ) {
							// kavg is the mean of the last KSmoothing raw values and becomes the
							// stored K.
							double kavg = 0;
							foreach( double k in ksm ) { kavg += k; }
							kavg = kavg / mKSmoothing;
							
							dsm.Enqueue( kavg );
							while( dsm.Count > mDSmoothing ) dsm.Dequeue();
							
							// D is the mean of the last DSmoothing K values. For K values of 60,
							// 70 and 80, D is 70, and with defaults the first D appears at bar 15.
							if( dsm.Count == mDSmoothing ) {
								double davg = 0;
								foreach( double d in dsm ) { davg += d; }
								davg = davg / mDSmoothing;
								mData.AddDataPoint( new STOValue( BarData[i].Time, K, kavg, davg, i ) );
							}
							else {
								// The K window is full but the D window is not, so D is stored as
								// -1.
								mData.AddDataPoint( new STOValue( BarData[i].Time, K, kavg, -1, i ) );
							}
						}
						else {
							// The K smoothing window is not yet full, so both K and D are stored
							// as -1 while KFast keeps the raw value.
							mData.AddDataPoint( new STOValue( BarData[i].Time, K, -1, -1, i ) );
						}
					}
				}
			} 
			catch( Exception e ) { Tracing.ErrorTrace("FastStochasticOscillatorStudy.ComputeStudy(), Computation failed. {0}", e ); }
			finally { mData.EndUpdate(); }
		}
		
		#endregion
	}
}
