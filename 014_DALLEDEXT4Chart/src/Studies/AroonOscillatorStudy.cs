/*
 * Computes the Aroon indicator for each bar of the study's bar data and draws the oscillator, Up
 * minus Down, in its own panel on a fixed -100 to 100 scale. ComputeStudy fills mData with one
 * AroonValue per bar from index mPeriods onward. OnRecomputeStudy clears mData and computes
 * everything again, while OnUpdateStudy resumes from the last stored point. Painting is split in
 * two passes. The buffered pass draws the guide lines and every segment except the newest one. The
 * unbuffered pass draws only that newest segment, plus a flat extension when the chart's interval
 * differs from the study's.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.ComponentModel;

using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;


namespace DALLEDEX.T4Chart.Studies
{
	/// <summary>
	/// T4 Aroon Oscillator Study
	/// </summary> 
	[StudyAttribute("AROON OSC", "Aroon Oscillator",
        StudyType.Indicator, StudyCategory.Oscillator,
        Description = "Shows whether a market is trending or oscillating.",
        Enabled = true)]
    [ConfigurableAttribute("AROON OSC", "Aroon Oscillator", UserDefaults = true)]
    internal class AroonOscillatorStudy : Study, IConfigurable2, IConfigurable
	{
        /// <summary>
        /// Aroon Oscillator value 
        /// </summary>
        public class AroonValue : IDataPointValue, IDataPoint
        {
            /// <summary>
            /// Returns the point object itself as the data source value, so consumers receive the
            /// whole AroonValue, with both Up and Down.
            /// </summary>
            object DALLEDEX.T4Chart.DataProvider.IDataSourceValue.Value { get { return this; } }
            readonly DateTime mTime;
            /// <summary>
            /// Position of the source bar in BarData; OnUpdateStudy passes the last point to
            /// ComputeStudy, which restarts its loop at this index.
            /// </summary>
            public readonly int DataIndex;
            public readonly double 
                Up = 0, 
                Down = 0;

            public AroonValue(DateTime time, double up, double down, int idx)
            {
                mTime = time; Up = up; Down = down; DataIndex = idx;
            }

            #region IDataPointValue Members

            /// <summary>
            /// The generic value is the Aroon up line, not the oscillator; the oscillator Up - Down
            /// is worked out wherever it is drawn or summarised.
            /// </summary>
            public double Value { get { return Up; } }

            public DateTime Time { get { return mTime; } }

            #endregion
        }

		int 
            mPeriods = 25;

        Color
            mLineColor = Color.Green;

        int
            mLineThickness = 1;
		
		/// <summary>
		/// Holds one AroonValue per computed bar, in bar order; it is empty until BarData has at
		/// least mPeriods + 1 bars.
		/// </summary>
		DataSeries mData = new DataSeries();                                

		public AroonOscillatorStudy(ChartPanel chart, BarInterval interval, IMarket market,
            string restoreID)
            : base(chart, interval, market, restoreID, "AROON OSC")
        {
        }

		public AroonOscillatorStudy(BarDataSeries series) : base(series)
        {
        }


        #region Configurable Properties
        [RequiresRole(UserRole.Standard)]
		[PropertyConfig("Bar Interval", "Bar size for this study.", 
            Restorable = false)]
        [DefaultOverridable(false)]
		public BarInterval BarSize
		{
			get { return BarInterval; }
			set { BarInterval = value; }
		}

        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("AROON OSC")]
        [DefaultOverridable(false)]
        public string Label
        {
            get { return CustomLabel; }
            set
            {
                // Only an empty string falls back to the default label; null is stored as given.
                if (value == string.Empty)
                    value = "AROON OSC";
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("Periods", "The number of periods to use in computing the aroon indicator.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(25)]
        public int Periods
        {
            get { return mPeriods; }
            set
            {
                // A full recompute runs only when the value actually changes, but listeners are
                // notified of a configuration change either way.
                bool update = (mPeriods != value);
                mPeriods = value;
                if (update)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("Line Color", "The color to draw the oscillator line.")]
        [DefaultValue(typeof(Color), "Green")]
        public Color AroonUpLineColor
        {
            get { return mLineColor; }
            // The setter only stores the colour; DrawChartPlot reads it when it builds the pen on
            // the next paint.
            set { mLineColor = value; }
        }

        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7)]
        [DefaultValue(1)]
        public int LineThickness
        {
            get { return mLineThickness; }
            set { mLineThickness = value; }
        }

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display Oscillator Value", "Display the oscillator value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayOscSummary { get; set; } = true;
        #endregion


        #region Study Implementation
        
        #region Properties
        /// <summary>
        /// Unique id for this study object
        /// </summary>
        public override string Id
        {
            get { return UniqueId.ToString(); }
        }

        /// <summary>
        /// Gets the name that display in the objects list.
        /// </summary>
        /// <remarks>
        /// The header bar above a study uses this name prefixed by the value title.
        /// </remarks>
        public override string StudyName
        {
            // Produces names such as "AROON OSC(25)" from the label and the period count.
            get { return string.Format("{0}({1})", Label, mPeriods); }
        }        

        protected override Summary GetSummary(DateTime time)        
        {
            if (!DisplaySummary)
                return Summary.Empty;

            // With no computed points, or with the value display turned off, the summary shows
            // just the study name.
            if (mData.Count == 0 || !DisplayOscSummary)
                return new Summary(SummaryIcon.Line, StudyName);

            AroonValue av = null;
            // DateTime.MaxValue selects the newest point rather than a nearest-time lookup.
            if (time != DateTime.MaxValue)
                av = mData.GetNearestItem(time) as AroonValue;
            else
                av=mData.GetLastItem() as AroonValue;

            // Shows the oscillator with two decimals, for example Up 80 and Down 40 give "AROON
            // OSC(25)  40.00".
            return new Summary(SummaryIcon.Line, string.Format("{0}  {1:N2}", StudyName, av.Up - av.Down));
        }

        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Separate; }
        }
         
        /// <summary>
        /// Create the value scale 
        /// </summary>
        /// <remarks>
        /// value scale for a study that is always -100 to 100 
        /// </remarks>
        public override IValueScale CreateValueScale()
        {
            ValueScaleOptions options = new ValueScaleOptions();
            // The scale is tight to the range from GetScaleValueRange, which is always -100 to
            // 100.
            options.BehaviorOptions |= ScaleBehavior.ScaleTight; 
            ValueScale scale = new ValueScale(Panel, options);

            return scale;
        }

        /// <summary>
        /// return the value range that is visible 
        /// </summary>
        /// <remarks>
        /// This method is needed just so the hi-lo scalar
        /// can exlclude studies that are outside the visiable range
        /// </remarks>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {   
            // The range is constant whatever time range is asked for, because each Aroon line lies
            // between 0 and 100, so their difference lies between -100 and 100.
            return new Range<double>(-100.0, 100.0);
        }

        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        public override int PreceedingIntervals
        {
            get
            {
                // The first mPeriods bars yield no value, because each point looks back mPeriods
                // bars.
                return mPeriods;
            }
        }
        #endregion


        #region Updating and Rendering
        protected override void OnUpdateStudy()
        {
            if (mData.Count == 0)
                ComputeStudy(null);
            else
            {
                // Resuming at the last stored point's DataIndex means that bar is computed again
                // along with any newer bars.
                AroonValue startpt = mData.GetLastItem() as AroonValue;
                ComputeStudy(startpt);
            }
        }

        /// <summary>
        /// Recompute the whole study
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            // Clearing first means the null start point makes ComputeStudy rebuild every point
            // from index mPeriods.
            mData.Clear();
            ComputeStudy(null);
        }

        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        protected override void OnResetStudy()
        {
            mData.Clear();
        }
        #endregion
        #endregion


        #region IConfigurable Members
        public string ObjectName
        {
            get { return this.StudyName; }
        }

        public string ObjectId
        {
            get { return Id; }
        }

        public string Category
        {
            get { return ((IConfigurable)Panel).Category; }
        }

        public IConfigCategory ConfigCategory
        {
            get { return ((IConfigurable2)Panel).ConfigCategory; }
        }

        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        public bool IsEnabled(string propertyname)
        {
            // The oscillator value option can be edited only while the summary as a whole is
            // displayed.
            if (propertyname == "DisplayOscSummary")
                return DisplaySummary;

            return IsPropertyEnabled(propertyname);
        }
        #endregion

        #region Draw Chart Data

        public DataSeries DataSeries { get { return mData; } }

        void DrawChartPlot(PaintArgs p)
		{
			// The hit regions are rebuilt on each buffered pass, because RegisterObjectRegion
			// below adds a region for every segment it draws.
			if (p.IsBuffered) 
				ClearHitCache();

            if (p.PlotRange.IsEmpty || mData.Count == 0)
                return;

            // The graphics state is saved so that changes made while drawing are undone in the
            // finally block, even after a render error.
            GraphicsState state = p.Graphics.Save();
            try
            {
                using (DisposableCollection disp = new DisposableCollection())
                {
                    // Both pens go into the disposable collection, so they are released when the
                    // using block ends.
                    Pen pn = new Pen(mLineColor, mLineThickness);
                    pn.EndCap = LineCap.Round;
                    disp.Add(pn);

                    Pen pn2 = new Pen(Color.DarkGray);
                    pn2.DashStyle = DashStyle.Dash;
                    disp.Add(pn2);

                    AroonValue p1 = null;
                    // The newest point divides the work: the buffered pass stops before it, and
                    // the unbuffered pass draws only the segment ending at it.
                    AroonValue p4 = mData.GetLastItem() as AroonValue;

                    if (p.IsBuffered)
                    {
                        // Guide lines at -50, 0 and 50; the zero line uses the dashed pen and the
                        // other two use solid dark gray.
                        int p1y = (int)Math.Round(p.ValueScale.ValuePosition((double)-50), 0);
                        int p1y2 = (int)Math.Round(p.ValueScale.ValuePosition((double)0), 0);
                        int p1y3 = (int)Math.Round(p.ValueScale.ValuePosition((double)50), 0);

                        p.Graphics.DrawLine(Pens.DarkGray, p.PlotRect.Left, p1y, p.PlotRect.Right, p1y);
                        p.Graphics.DrawLine(pn2, p.PlotRect.Left, p1y2, p.PlotRect.Right, p1y2);
                        p.Graphics.DrawLine(Pens.DarkGray, p.PlotRect.Left, p1y3, p.PlotRect.Right, p1y3);

                        foreach (AroonValue av in mData.PointsBetween(p.PlotRange))
                        {
                            // Stopping at the newest point leaves the final segment to the
                            // unbuffered pass, which redraws it as the last bar changes.
                            if (av == p4)
                                break;
                            if (p1 == null)
                            {
                                // The first visible point is only an anchor; segments start from
                                // the second point onward.
                                p1 = av;
                            }
                            else
                            {
                                if (p1.Up >= 0)
                                {
                                    // Each segment joins the oscillator values Up - Down of
                                    // consecutive points, converted to pixel positions with the
                                    // panel's time and value scales.
                                    double p1v = p1.Up - p1.Down;
                                    double p2v = av.Up - av.Down;
                                    int p1x = (int)Math.Round(p.TimeScale.GetTimePosition(p1.Time), 0);
                                    int p2x = (int)Math.Round(p.TimeScale.GetTimePosition(av.Time), 0);
                                    int p1y4 = (int)Math.Round(p.ValueScale.ValuePosition(p1v), 0);
                                    int p2y = (int)Math.Round(p.ValueScale.ValuePosition(p2v), 0);

                                    p.Graphics.DrawLine(pn, p1x, p1y4, p2x, p2y);
                                    RegisterObjectRegion(new LineRegion(p1x, p1y4, p2x, p2y));
                                }
                                // Each point becomes the start of the next segment, whether or not
                                // a segment was drawn.
                                p1 = av;
                            }
                        }
                    }
                    else
                    {
                        // Finds the point before the newest one, so the single moving segment can
                        // be drawn; with only one point nothing is drawn.
                        p1 = mData.GetPreceedingItem(p4.Time) as AroonValue;
                        if (p1 != null)
                        {
                            // The segment is drawn only if its time span overlaps the visible plot
                            // range.
                            if (p.PlotRange.Intersects(new TimeRange(p1.Time, p4.Time)))
                            {
                                if (p1.Up >= 0)
                                {
                                    double p1v = p1.Up - p1.Down;
                                    double p2v = p4.Up - p4.Down;
                                    int p1x = (int)Math.Round(p.TimeScale.GetTimePosition(p1.Time), 0);
                                    int p2x = (int)Math.Round(p.TimeScale.GetTimePosition(p4.Time), 0);
                                    int p1y = (int)Math.Round(p.ValueScale.ValuePosition(p1v), 0);
                                    int p2y = (int)Math.Round(p.ValueScale.ValuePosition(p2v), 0);

                                    p.Graphics.DrawLine(pn, p1x, p1y, p2x, p2y);
                                    RegisterObjectRegion(new LineRegion(p1x, p1y, p2x, p2y));
                                }

                                // When the study's bar interval differs from the chart's and the
                                // chart has a later bar, the newest value is carried forward to
                                // that bar's time.
                                if (!this.BarInterval.Equals(p.ChartInterval) && p.LastBarTime > p4.Time)
                                {
                                    if (p4.Up >= 0)
                                    {
                                        double p3v = p4.Up - p4.Down;
                                        int p3x = (int)Math.Round(p.TimeScale.GetTimePosition(p4.Time), 0);
                                        int p4x = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);
                                        int p3y = (int)Math.Round(p.ValueScale.ValuePosition(p3v), 0);
                                        // Both ends use the same value, so the extension is a
                                        // horizontal line at the newest oscillator level.
                                        int p4y = (int)Math.Round(p.ValueScale.ValuePosition(p3v), 0);

                                        p.Graphics.DrawLine(pn, p3x, p3y, p4x, p4y);
                                        RegisterObjectRegion(new LineRegion(p3x, p3y, p4x, p4y));
                                    }
                                }
                            }
                        }
                    } // else
                }
            }
            catch (Exception e)
            {
                // Render errors are traced and not rethrown, so a failure leaves the plot partly
                // drawn instead of stopping the paint.
                Tracing.ErrorTrace("AroonOscillatorStudy.DrawChartPlot(), Render error. {0}", e);
            }
            finally
            {
                p.Graphics.Restore(state);
            }
		}
		#endregion
				
		#region Compute Values
        /// <summary>
        /// <para>Method to compute the Aroon Indicators.</para>
        /// <para>The Aroon definition is based on calculating the number of periods 
        /// that have elapsed since the maximum high or minimum low occurred. If the 
        /// current bar is the period high (or low) the corresponding Aroon line is 100, 
        /// and it drops by 100 divided by the number of periods for each bar that has 
        /// passed since then. The oscillator is the up line minus the down line.</para>
        /// <para>The number of periods used in the calculation is customizable.</para>
        /// </summary>
        /// <param name="startpt">the value whose data index starts the computation</param> 
        void ComputeStudy(AroonValue startpt)
		{
            // At least mPeriods + 1 bars are needed, so that the look-back BarData[i - p3] at the
            // first index i = mPeriods reaches index 0 and no lower.
            if (BarData.Count < mPeriods + 1) 
                return;

            // A full compute starts at index mPeriods, the first bar with a complete look-back
            // window.
            int p1 = mPeriods;
            if (startpt != null)
                p1 = startpt.DataIndex;
			
			mData.BeginUpdate();
			try
			{
				for (int i = p1; i < BarData.Count; i++)  
                { 
                    IBarDataPoint bothis = BarData[i]; 
 
                    // The search begins with the current bar itself at distance 0, so a bar that
                    // sets a new extreme gets 100.
                    int indexhi = 0; 
                    double valuehi = bothis.High; 
                    int indexlo = 0; 
                    double valuelo = bothis.Low; 
 
                    // The window covers mPeriods + 1 bars: the current bar and the mPeriods bars
                    // before it.
                    for (int p3 = 1; p3 < mPeriods + 1; p3++) 
                    { 
                        IBarDataPoint bodata = BarData[i-p3]; 
  
                        // The comparison uses >= and walks backward, so among equal highs the
                        // oldest one in the window wins and gives the larger distance.
                        if (bodata.High >= valuehi) 
                        { 
                            indexhi = p3; 
                            valuehi = bodata.High; 
                        } 
  
                        // The low is tracked the same way, with the same tie rule: the oldest
                        // equal low wins.
                        if (bodata.Low <= valuelo) 
                        { 
                            indexlo = p3; 
                            valuelo = bodata.Low; 
                        } 
                    }

                    // With mPeriods 25 and the highest high 5 bars back, the up line is (25 - 5) /
                    // 25 * 100 = 80; distances run from 0 to mPeriods, so the result runs from 100
                    // down to 0.
                    double aroonhi = ((double)(mPeriods - indexhi) / (double)mPeriods) * 100.0; 
                    double aroonlow = ((double)(mPeriods - indexlo) / (double)mPeriods) * 100.0; 
 
                    // The bar index is stored so a later incremental update can resume from this
                    // point.
                    mData.AddDataPoint(new AroonValue(bothis.Time, aroonhi, aroonlow, i));
                }
			}
            catch (Exception e)
            {
                // A failure is traced and leaves whatever points were already added in mData.
                Tracing.ErrorTrace("AroonOscillatorStudy.ComputeStudy(), Computation failed. {0}", e);
            }
			finally
			{
				// EndUpdate runs in finally, so it is paired with BeginUpdate even when the
				// computation throws.
				mData.EndUpdate();                
			}
        }
        #endregion
    } 
}
