/*
 * Computes a slow stochastic oscillator from the chart's bar data and paints its %K and %D lines
 * in a separate panel scaled 0 to 100. ComputeStudy walks the bars in order. It turns each
 * High/Low/Close window into a raw %K, averages those into %K and then into %D, and appends one
 * STOValue per bar to mData. OnRecomputeStudy empties mData and rebuilds it from the first bar,
 * while OnUpdateStudy trims mData and resumes from its last stored point. DrawChartPlot,
 * GetSummaries and the IDataProvider members all read mData, and the series' update event is
 * re-raised as this study's DataSourceUpdated.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Collections;
using System.Windows.Forms;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;

namespace DALLEDEX.T4Chart.Studies
{
    [Study("Slow STO", "Slow Stochastic Oscillator", StudyType.Indicator, StudyCategory.Oscillator,
		Description="A slow stochastic oscillator.", Enabled=true)]
	[Configurable("Slow STO", "Slow Stochastic Oscillator", UserDefaults=true)]
    [ChartTypeSupported(ChartType.Renko, true)]
    [ChartTypeSupported(ChartType.PointAndFigure, true)]
	[SupportsPiggyback("PiggybackMA")]
    internal class SlowStochasticOscillatorStudy : Study, IDataProvider    
    {
        /// <summary>
        /// Shared by every instance of the study and built once in the static constructor, which
        /// exposes K and D through it.
        /// </summary>
        private static readonly DataDefinition DataDef;
        private int mPeriods = 14;					//The number of periods for the stochastic
        private int mKSmoothing = 3;				//The number of periods to smooth %K
        private int mDSmoothing = 3;				//The number of periods to smooth %D
        private Color mKLineColor = Color.Black;	//The color for%K. 
        private Color mDLineColor = Color.Red;		//The color for%D. 
        private int mLineThickness = 1;				//Normal line thickness
        
        /// <summary>
        /// Written by ComputeStudy, trimmed at its end by OnUpdateStudy, and emptied by
        /// OnRecomputeStudy and OnResetStudy.
        /// </summary>
        private DataSeries<STOValue> mData = new DataSeries<STOValue>();
        
        #region Public Properties

		[PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.",
			CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool DisplaySummary
		{
			get; set;
		} = true;

		[PropertyConfig("Arrange Vertically", "Whether to display the summaries vertically or on a single line.",
			CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool ArrangeSummariesVertically
		{
			get; set;
		} = true;

		[PropertyConfig("Display %K Value", "Display the oscillator value.",
			CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool DisplayPctKSummary
		{
			get; set;
		} = true;

		[PropertyConfig("Display %D Value", "Display the oscillator value.",
			CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool DisplayPctDSummary
		{
			get; set;
		} = true;

		public SlowStochasticOscillatorStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
			: base(chart, interval, market, restoreID, "Slow STO")
		{
            // Both constructors hook the series' update event so that listeners of this study hear
            // about changes to mData.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

		public SlowStochasticOscillatorStudy(BarDataSeries series)
            : base(series)
		{
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

		/// <summary>
		/// Re-raises the series update with this study as sender. An exception thrown by a listener
		/// is logged and swallowed, so it does not propagate back into the series update that
		/// raised the event.
		/// </summary>
		private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if(DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch(Exception x)
                {
                    Tracing.ErrorTrace("SlowStochasticOscillatorStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", x);
                }
            }
        }

		[RequiresRole(UserRole.Standard)]
		[PropertyConfig("Bar Interval", "Bar size for this study.",Restorable=false)]
		[DefaultOverridable(false)]
		public BarInterval BarSize
		{
			get
			{
				return BarInterval;
			}
			set
			{
				BarInterval = value;
			}
		}

		[PropertyConfig("Custom Label", "Custom label for this study.")]
		[DefaultValue("Slow STO")]
		[DefaultOverridable(false)]
		public string Label
		{
			get { return CustomLabel; }
			set
			{
				// An empty label is replaced with the default name, so StudyName and every summary
				// line keep a visible prefix.
				if(value == string.Empty) value = "Slow STO";
				CustomLabel = value;
				OnConfigChanged();			//Notify config changed
			}
		}

		[PropertyConfig("Periods", "The number of periods to use in computing the stochastics.", MinValue=1,MaxValue=10000)]
		[DefaultValue(14)]
		public int Periods
		{
			get { return mPeriods; }
			set
			{
				// Only a changed value triggers a full rebuild of mData, but OnConfigChanged still
				// runs on every set.
				bool Recompute = mPeriods != value;
				mPeriods = value;
                if(Recompute) RecomputeStudy();
				OnConfigChanged();				//Notify config changed
			}
		}

		[PropertyConfig("K Smoothing Periods", "The number of periods to smooth the K value.", MinValue=1, MaxValue=10000)]
		[DefaultValue(3)]
		public int KSmoothingPeriods
		{
			get { return mKSmoothing; }
			set
			{
				// As with Periods, the rebuild happens only when the smoothing length actually
				// changes.
				bool Recompute = mKSmoothing != value;
				mKSmoothing = value;
				if(Recompute) RecomputeStudy();
				OnConfigChanged();				//Notify config changed
			}
		}

		[PropertyConfig("D Smoothing Periods", "The number of periods to smooth the D value..", MinValue=1,MaxValue=10000)]
		[DefaultValue(3)]
		public int DSmoothingPeriods
		{
			get { return mDSmoothing; }
			set
			{
				// As with Periods, the rebuild happens only when the smoothing length actually
				// changes.
				bool Recompute = mDSmoothing != value;
				mDSmoothing = value;
				if(Recompute) RecomputeStudy();
				OnConfigChanged();				//Notify config changed
			}
		}

		[PropertyConfig("K Line Color", "The color to draw the K line of this study.")]
		[DefaultValue(typeof(Color),"Black")]
		public Color KLineColor
		{
			get { return mKLineColor; }
			set { mKLineColor = value; }
		}

        [PropertyConfig("D Line Color", "The color to draw the D line of this study.")]
		[DefaultValue(typeof(Color),"Red")]
		public Color DLineColor
		{
			get { return mDLineColor; }
			set { mDLineColor = value; }
		}
		
		[PropertyConfig("Line Thickness", "The thickness of the line.", MinValue=0, MaxValue=7)]
		[DefaultValue(1)]
		public int LineThickness
		{
			get { return mLineThickness; }
			set 
			{ 
				mLineThickness = value; 
			}
		}
		#endregion

        public override string Id
        {
            get
            {
                return this.UniqueId.ToString();
            }
        }

		public override string StudyName
		{
			get
			{
                // With the defaults this gives "Slow STO (14,3,3)". The same text is the prefix of
                // the summary lines and the ObjectName.
                return string.Format("{0} ({1},{2},{3})", Label,mPeriods,mKSmoothing,mDSmoothing);
			}
		}

		/// <summary>
		/// Builds the legend lines for the point nearest to time, or for the last point when time
		/// is DateTime.MaxValue. The vertical layout gives a %K line (or just the name) in the K
		/// color, plus an optional %D line in the D color. The single-line layout joins the enabled
		/// values after the name, e.g. "Slow STO (14,3,3) %K: 62.50 %D: 58.10". Until the smoothing
		/// windows fill, K or D holds -1 and is printed as that number.
		/// </summary>
		public override List<Summary> GetSummaries(DateTime time, double? value, bool forceNoVertical)
		{
			List<Summary> Summaries = new List<Summary>();

			if(!DisplaySummary) return Summaries;

			// With no computed points only the name is shown, so ptdata is never looked up in an
			// empty series.
			if(mData.Count == 0)
			{
				Summaries.Add(new Summary(SummaryIcon.Line, StudyName, mKLineColor));
				return Summaries;
			}

			STOValue ptdata = null;
			if(time != DateTime.MaxValue)
			{
				ptdata = mData.GetNearestItem(time);
			}
			else
			{
				ptdata = mData.GetLastItem();
			}

			// forceNoVertical lets the caller demand the single-line form even when vertical
			// arrangement is turned on.
			if(ArrangeSummariesVertically && !forceNoVertical)
			{
				if(DisplayPctKSummary)
				{
					Summaries.Add(new Summary(SummaryIcon.Line, string.Format("{0} %K: {1:N2}",StudyName,ptdata.K), mKLineColor));
				}
				else
				{
					Summaries.Add(new Summary(SummaryIcon.Line, StudyName, mKLineColor));
				}
				
				if(DisplayPctDSummary)
				{
					Summaries.Add(new Summary(SummaryIcon.Line, string.Format("%D: {0:N2}", ptdata.D), mDLineColor));
				}
			}
			else
			{
				List<string> Values = new List<string>();

				if(DisplayPctKSummary)
				{
					Values.Add(string.Format("%K: {0:N2}",ptdata.K));
				}
				if(DisplayPctDSummary)
				{
					Values.Add(string.Format("%D: {0:N2}",ptdata.D));
				}

				if(Values.Count > 0)
				{
                    Summaries.Add(new Summary(SummaryIcon.Line, StudyName + " " + string.Join(" ", Values), mKLineColor));
				}
				else
				{
					Summaries.Add(new Summary(SummaryIcon.Line, StudyName, mKLineColor));
				}
			}
			
			return Summaries;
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
			ValueScaleOptions Options = new ValueScaleOptions();
			Options.BehaviorOptions |= ScaleBehavior.ScaleTight;
			ValueScale Scale = new ValueScale(Panel,Options);
			return Scale;
		}

		public override DALLEDEX.T4Grid.Types.Range<double> GetScaleValueRange(TimeRange range)
		{
			//Always from 0 to 100
			return new DALLEDEX.T4Grid.Types.Range<double>(0,100);
		}
	
		/// <summary>
		/// The span is whatever mData covers, so it starts at the bar where the Periods window
		/// first filled, not at the first bar.
		/// </summary>
		public override TimeRange GetTimeRange()
		{
			return mData.SeriesTimeRange;
		}

		/// <summary>
		/// Returns Periods, the number of bars that must be in the window before ComputeStudy adds
		/// its first point.
		/// </summary>
		public override int PreceedingIntervals
		{
			get	{ return Periods; }
		}

		/// <summary>
		/// Resumes the computation instead of rebuilding it. When the bar data carries a
		/// "BaseDataPoint", every stored point later than that bar's time is removed first, and
		/// computation restarts at the last point that remains. Otherwise it restarts at the last
		/// stored point. In both cases the starting point itself is computed again from the current
		/// bar.
		/// </summary>
		protected override void OnUpdateStudy()
		{
			if(mData.Count == 0)
			{
				ComputeStudy(null);	
			}
			else
			{
                //Note: For replay-style datasources (like tradestation, ninjatrader), the last value may be an intra-bar value being updated.
                //      So we attempt to back up the initial starting point to make sure we get the latest computed value for the last 
                //		bar added.

				BarDataSeries Bars = BarData;
				STOValue startpt = null;
				if(Bars != null)
				{
					IBarDataPoint BaseDP = Bars.GetExData("BaseDataPoint") as IBarDataPoint;
					if(BaseDP != null)
					{
						STOValue LastValue = mData.GetLastItem();
						// Points are removed from the end only, so mData stays in time order. If
						// every point is later than the base bar, the loop ends with LastValue
						// null.
						while(LastValue != null && LastValue.Time > BaseDP.Time)
						{
							mData.RemoveDataPoint(LastValue);
							LastValue = mData.GetLastItem();
						}
						startpt = LastValue;
					}
				}

				// When there is no base bar, or the trim emptied mData, the last item is used. On
				// an empty series that is null, so ComputeStudy starts again from bar 0.
				if(startpt == null)
				{
					startpt = mData.GetLastItem();
				}

				ComputeStudy(startpt);
			}
		}

        /// <summary>
        /// Full rebuild. Emptying the series first means no points computed with earlier settings
        /// remain before ComputeStudy(null) walks every bar.
        /// </summary>
        protected override void OnRecomputeStudy()
		{
			mData.Clear();

			//Create the data points
			ComputeStudy(null);
		}

        public override void Paint(PaintArgs p)
		{
			DrawChartPlot(p);
		}

        /// <summary>
        /// Only empties the series. Values return once an update or recompute calls ComputeStudy
        /// again; an update on an empty series starts from bar 0.
        /// </summary>
        protected override void OnResetStudy()
		{
			mData.Clear();
		}

        #region IDataProvider implementation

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

        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        public bool IsEnabled(string propertyname)
        {
			// The two per-value summary switches are editable only while DisplaySummary is on;
			// every other property follows the base rules.
			if(propertyname == "DisplayPctKSummary" || propertyname == "DisplayPctDSummary") return DisplaySummary;
            return IsPropertyEnabled(propertyname);
        }

        public DataDefinition DataDefinition
        {
            get { return DataDef; }
        }

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        public IDataSource Data
        {
            get { return mData; }
        }
        #endregion

        public DataSeries<STOValue> DataSeries
        {
            get { return mData; }
        }

        #region STO Value
        /// <summary>
        /// One computed bar: the raw %K (KFast), the smoothed %K and %D, and the BarData index the
        /// bar came from. K and D hold -1 until their smoothing windows have filled. DrawChartPlot
        /// and the priming step in ComputeStudy both treat that value as not yet computed.
        /// </summary>
        public class STOValue : IDataPointValue, IDataSourceValue
        {
            private readonly DateTime mTime;
            public readonly double KFast;
            public readonly double K = -1;
            public readonly double D = -1;
            /// <summary>
            /// Gives ComputeStudy the bar index to resume from when this point is used as a
            /// starting point.
            /// </summary>
            public readonly int DataIndex;

            public STOValue(DateTime time, double kfast, double k, double d, int idx)
            {
                mTime = time;
                KFast = kfast;
                K = k;
                D = d;
                DataIndex = idx;
            }

            /// <summary>
            /// The plain value of a point is its %K.
            /// </summary>
            public double Value
            {
                get { return K; }
            }

            public DateTime Time
            {
                get { return mTime; }
            }

            /// <summary>
            /// The data-source view returns the whole object, so both K and D stay reachable
            /// through the DataDefinition fields.
            /// </summary>
            object IDataSourceValue.Value
            {
                get { return this; }
            }
        }
        #endregion

        #region Private helper methods

		//Paints the %K and %D lines
	    private void DrawChartPlot(PaintArgs p)
		{
			// Painting runs in two passes. The buffered pass draws the 20/50/80 guide lines and
			// every segment in the visible range except the one ending at the last point. The
			// non-buffered pass draws only that last segment, which is the one still changing.
			// Only the buffered pass clears the hit cache, so regions registered by non-buffered
			// passes add up until the next buffered paint.
			bool IsBuffered = p.IsBuffered;
			if(IsBuffered)
			{
				//Indicates to the panel that the object hit cache needs clearing
				ClearHitCache();
			}
			
			if(p.PlotRange.IsEmpty)	return;
			if(mData.Count == 0)	return;

			// The graphics state is saved here and restored in finally, so changes made while
			// drawing do not carry over into later painting, even after a logged render error.
			GraphicsState State = p.Graphics.Save();
			try
			{
				// The collection disposes all three pens when drawing ends.
				using(DisposableCollection pens = new DisposableCollection())
				{
					Pen KPen = new Pen(mKLineColor, mLineThickness);
					KPen.EndCap = LineCap.Round;
					pens.Add(KPen);
					Pen DPen = new Pen(mDLineColor, mLineThickness);
					DPen.EndCap = LineCap.Round;
					pens.Add(DPen);
					Pen midPen = new Pen(Color.DarkGray);
					midPen.DashStyle = DashStyle.Dash;
					pens.Add(midPen);

					STOValue prevpt = null;
					STOValue LastItem = mData.GetLastItem();
					 
					if(IsBuffered)
					{
						// The guide lines at 20 and 80 are solid, the one at 50 is dashed, and
						// each position is rounded to a whole pixel.
						int Pos = (int)Math.Round(p.ValueScale.ValuePosition(20),0);
						p.Graphics.DrawLine(Pens.DarkGray, p.PlotRect.Left, Pos, p.PlotRect.Right, Pos);

						Pos = (int)Math.Round(p.ValueScale.ValuePosition(50),0);
						p.Graphics.DrawLine(midPen,p.PlotRect.Left,Pos,p.PlotRect.Right,Pos);

						Pos = (int)Math.Round(p.ValueScale.ValuePosition(80),0);
						p.Graphics.DrawLine(Pens.DarkGray, p.PlotRect.Left, Pos, p.PlotRect.Right, Pos);

						foreach(STOValue value in mData.PointsBetween(p.PlotRange))
						{
							//Since we don't know the close time of the bar, we just plot up to the start
							//time of the last incomplete bar.
							if(value == LastItem)
							{
								break;
							}
						
							// The first point in range only seeds prevpt; each later point draws a
							// segment from prevpt to itself.
							if(prevpt == null)
							{
								prevpt = value;
								continue;
							}
					
							// A segment is drawn only from a computed value, so the leading -1
							// placeholders produce no line.
							if(prevpt.D >= 0)
							{
								int x0 = (int)Math.Round(p.TimeScale.GetTimePosition(prevpt.Time),0);
								int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(value.Time),0);
								int y0 = (int)Math.Round(p.ValueScale.ValuePosition(prevpt.D),0);
								int y1 = (int)Math.Round(p.ValueScale.ValuePosition(value.D),0);
						
								p.Graphics.DrawLine(DPen,x0,y0,x1,y1);
						
								//Register a line region for this piecewise part of the price line
								RegisterObjectRegion(new LineRegion(x0,y0,x1,y1));
							}

							if(prevpt.K >= 0)
							{
								int x0 = (int)Math.Round(p.TimeScale.GetTimePosition(prevpt.Time),0);
								int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(value.Time),0);
								int y0 = (int)Math.Round(p.ValueScale.ValuePosition(prevpt.K),0);
								int y1 = (int)Math.Round(p.ValueScale.ValuePosition(value.K),0);
						
								p.Graphics.DrawLine(KPen,x0,y0,x1,y1);
						
								//Register a line region for this piecewise part of the price line
								RegisterObjectRegion(new LineRegion(x0,y0,x1,y1));
							}
					
							prevpt = value;
						}
					}
					else
					{
						// Uses the point before the last one, so only the final segment is drawn,
						// and only when its span overlaps the visible range.
						prevpt = mData.GetPreceedingItem(LastItem.Time);
						if(prevpt != null)
						{
							TimeRange PointRange = new TimeRange(prevpt.Time,LastItem.Time);
							if(p.PlotRange.Intersects(PointRange))
							{
								if(prevpt.D >= 0)
								{
									int x0 = (int)Math.Round(p.TimeScale.GetTimePosition(prevpt.Time),0);
									int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(LastItem.Time),0);
									int y0 = (int)Math.Round(p.ValueScale.ValuePosition(prevpt.D),0);
									int y1 = (int)Math.Round(p.ValueScale.ValuePosition(LastItem.D),0);

									p.Graphics.DrawLine(DPen,x0,y0,x1,y1);
						
									//Register a line region for this piecewise part of the price line
									RegisterObjectRegion(new LineRegion(x0,y0,x1,y1));
								}

								if(prevpt.K >= 0)
								{
									int x0 = (int)Math.Round(p.TimeScale.GetTimePosition(prevpt.Time),0);
									int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(LastItem.Time),0);
									int y0 = (int)Math.Round(p.ValueScale.ValuePosition(prevpt.K),0);
									int y1 = (int)Math.Round(p.ValueScale.ValuePosition(LastItem.K),0);
						
									p.Graphics.DrawLine(KPen,x0,y0,x1,y1);
						
									//Register a line region for this piecewise part of the price line
									RegisterObjectRegion(new LineRegion(x0,y0,x1,y1));
								}

								//If the current bar interval does not match the chart interval, we plot the incomplete
								//bar along the line formed at the current value
								if(!BarInterval.Equals(p.ChartInterval))
								{
									// The last point's values are drawn flat from its start time
									// to p.LastBarTime, for instance when the study's bars are
									// longer than the chart's and the current study bar is still
									// open.
									if(p.LastBarTime > LastItem.Time)
									{
										if(LastItem.D >= 0)
										{
											int x0 = (int)Math.Round(p.TimeScale.GetTimePosition(LastItem.Time),0);
											int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime),0);
											int y0 = (int)Math.Round(p.ValueScale.ValuePosition(LastItem.D),0);
											int y1 = (int)Math.Round(p.ValueScale.ValuePosition(LastItem.D),0);

											p.Graphics.DrawLine(DPen,x0,y0,x1,y1);
						
											//Register a line region for this piecewise part of the price line
											RegisterObjectRegion(new LineRegion(x0,y0,x1,y1));
										}

										if(LastItem.K >= 0)
										{
											int x0 = (int)Math.Round(p.TimeScale.GetTimePosition(LastItem.Time),0);
											int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime),0);
											int y0 = (int)Math.Round(p.ValueScale.ValuePosition(LastItem.K),0);
											int y1 = (int)Math.Round(p.ValueScale.ValuePosition(LastItem.K),0);
						
											p.Graphics.DrawLine(KPen,x0,y0,x1,y1);
						
											//Register a line region for this piecewise part of the price line
											RegisterObjectRegion(new LineRegion(x0,y0,x1,y1));
										}
									}
								}
							}
						}
					}
				}
			}
			catch(Exception x)
			{
				// Render errors are logged and not rethrown.
				Tracing.ErrorTrace("SlowStochasticOscillatorStudy.DrawChartPlot(), Render error. {0}",x);
			}
			finally
			{
				p.Graphics.Restore(State);
			}
		}
		
		//Computes the range high, range low, %K and %D
		private void ComputeStudy(STOValue startpt)
		{
			// Walks BarData from start to the end. Each bar's High and Low join a window of
			// Periods bars. Once the window is full, raw %K = 100 * (Close - lowest Low) /
			// (highest High - lowest Low). Example with Periods 3: highs 10, 12, 11, lows 8, 9, 7
			// and close 10 give 100 * (10 - 7) / (12 - 7) = 60. %K is the mean of the last
			// KSmoothing raw values and %D the mean of the last DSmoothing %K values, e.g. raw
			// values 60, 40 and 80 give %K 60.
			int start = 0;

			// These non-generic queues hold boxed doubles, which is why the Peek results are cast
			// back to double.
			Queue MaxQ = new Queue();
			Queue MinQ = new Queue();
			Queue KFastQ = new Queue();
			Queue KQ = new Queue();

			// BeginUpdate and EndUpdate bracket all additions. EndUpdate sits in finally so the
			// update is closed even after a logged failure.
			mData.BeginUpdate();
			try
			{
				//When continuing from a starting point, prime the queues
				//with the values preceding it
				if(startpt != null)
				{
					//Re-compute totals for the queue
					start = startpt.DataIndex;
					// Priming replays up to MaxPrev - 1 bars before start, so that all three
					// windows can be full again when start is reached. Example: Periods 14 with
					// smoothing 3 and 3 and start 100 replays bars 87 to 99.
					int MaxPrev = Math.Max(mPeriods, Math.Max(mKSmoothing, mDSmoothing));
					int MaxPrevStart = Math.Max(0, start - MaxPrev + 1);
					for(int i=MaxPrevStart; i < start; i++)
					{
						IBarDataPoint DP = BarData[i];

						MaxQ.Enqueue(DP.High);
						MinQ.Enqueue(DP.Low);
						
						//Only include if %KFast has been computed
						STOValue k = mData[DP.Time] as STOValue;
						// Raw and smoothed values are taken from the stored points, not
						// recomputed. A bar with no stored point adds only its High and Low.
						if(k != null)
						{
							KFastQ.Enqueue(k.KFast);
							if(KFastQ.Count > mKSmoothing)
							{
								KFastQ.Dequeue();
							}

							//Only include the %K if it has been computed
							if(k.K >= 0)
							{
								KQ.Enqueue(k.K);
								if(KQ.Count > mDSmoothing)
								{
									KQ.Dequeue();
								}
							}
						}	
					}					
				}

				// The bar at start is computed again along with every later bar, so a stored value
				// for a last bar that is still changing gets refreshed.
				for(int i = start; i < BarData.Count; i++)
				{
					IBarDataPoint DataPoint = BarData[i];

					MaxQ.Enqueue(DataPoint.High);
					MinQ.Enqueue(DataPoint.Low);

					//We don't compute %K until we have the requested Periods in the queue
					while(MaxQ.Count > mPeriods)
					{
						// MaxQ and MinQ are filled and trimmed together, so MaxQ's count stands
						// for both queues.
						MaxQ.Dequeue();
						MinQ.Dequeue();
					}
					// Until Periods bars have been seen no point is added at all, so mData begins
					// at bar index Periods - 1.
					if(MaxQ.Count == mPeriods)
					{
						//This is the standard method for computing a "raw" %K
						double MaxVal = (double)MaxQ.Peek();
						foreach(double value in MaxQ)
						{
							MaxVal = Math.Max(MaxVal, value);
						}
						double MinVal = (double)MinQ.Peek();
						foreach(double value in MinQ)
						{
							MinVal = Math.Min(MinVal, value);
						}
						// A window whose highest High equals its lowest Low would divide by zero,
						// so the raw %K is set to the midpoint, 50.
						double KFast = 50;
						if(MaxVal != MinVal)
						{
							KFast = 100 * ((DataPoint.Close - MinVal) / (MaxVal - MinVal));
						}
						KFastQ.Enqueue(KFast);
						while(KFastQ.Count > mKSmoothing)
						{
							KFastQ.Dequeue();
						}

						//We don't compute %K until we have the requested %KFast's in the queue
						if(KFastQ.Count == mKSmoothing)
						{
							//Our %K is the mean of the %KFast values
							double K = 0;
							foreach(double value in KFastQ)
							{
								K += value;
							}
							K = K / (double)mKSmoothing;
							KQ.Enqueue(K);
							while(KQ.Count > mDSmoothing)
							{
								KQ.Dequeue();
							}

							//We don't compute %D until we have the requested number of %K's
							if(KQ.Count == mDSmoothing)
							{
								double D = 0;
								foreach(double value in KQ)
								{
									D += value;
								}
								D = D / (double)mDSmoothing;

								// Stores index i, which OnUpdateStudy later hands back through
								// DataIndex as the position to resume from.
								mData.AddDataPoint(new STOValue(BarData[i].Time,KFast,K,D,i));
							}
							else
							{
								// -1 marks a %D whose window of %K values has not yet filled.
								mData.AddDataPoint(new STOValue(BarData[i].Time,KFast,K,-1,i));
							}
						}
						else
						{
							// Both K and D stay -1 until KSmoothing raw values exist.
							mData.AddDataPoint(new STOValue(BarData[i].Time,KFast,-1,-1,i));
						}
					}
				}
			}
			catch(Exception x)
			{
				// A failure is logged, and the points added before it remain in mData.
				Tracing.ErrorTrace("SlowStochasticOscillatorStudy.ComputeStudy(), Computation failed. {0}",x);
			}
			finally
			{
				mData.EndUpdate();
			}
		}

        #endregion

        static SlowStochasticOscillatorStudy()
        {
            // Declares the two exported fields, K as STOk and D as STOd, each formatted with two
            // decimals.
            DataDef = new DataDefinition("STO", typeof(STOValue));
            DataDef.AddDataField(new DataField<STOValue, double>("STOk", v => v.K, true, "{0:N2}", false, true));
            DataDef.AddDataField(new DataField<STOValue, double>("STOd", v => v.D, true, "{0:N2}", false, true));
        }
    }	
}
