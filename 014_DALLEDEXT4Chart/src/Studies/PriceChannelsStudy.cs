using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Overlay that draws the highest high and the lowest low of the preceding Periods bars as two
    /// lines, shifted by Offset bars, with an optional dotted midline.
    /// </summary>
    [Study("PCHAN", "Price Channels", StudyType.Overlay, StudyCategory.Overlay, 
        Description = "A chart overlay that shows a channel made from the highest high and lowest low for a given period of time.", Enabled = true)]
    [Configurable("Price Channels", "Displays price channels overlayed over the price bars.", UserDefaults = true)]
    internal class PriceChannelsStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        #region defaults
        public const int DefaultPeriods    = 20;

        public const int DefaultOffset = 0;

        public const bool DefaultDisplayChannelAvg = true;
        #endregion

        #region definitions
        /// <summary>
        /// One channel point. Upper and Lower are the extremes of the window, and DataIndex is the
        /// bar index it was computed at, which lets an update resume from that bar.
        /// </summary>
        class SMAValue : IDataPointValue
            {
            readonly DateTime mTime;
            public readonly double Upper;
            public readonly double Lower;
            public readonly int    DataIndex;

            public SMAValue(DateTime time, double upper, double lower, int idx )
                {
                mTime = time;
                this.Upper = upper;
                this.Lower = lower;
                DataIndex = idx;
                }

            /// <summary>
            /// The generic value of a point is its upper channel.
            /// </summary>
            public double Value { get { return Upper; } }

            public DateTime Time { get { return mTime; } }

            /// <summary>
            /// The untyped value is the whole point, so consumers can read both channels through
            /// DataDef.
            /// </summary>
            object IDataSourceValue.Value { get { return this; } }
            }
        #endregion

        #region private members

        private static readonly DataDefinition DataDef;

        /// <summary>
        /// The number of periods to use in the price channel calculation.
        /// </summary>
        private int mPeriods    = DefaultPeriods;

        /// <summary>
        /// The number of periods (/intervals) to offset between the close bar and the period to compute the channel.
        /// </summary>
        private int mOffset = DefaultOffset;

        /// <summary>
        /// True if the channel average line is to be displayed
        /// </summary>
        private bool mDisplayAvgLine = DefaultDisplayChannelAvg;

		/// <summary>
		/// The color of the line.
		/// </summary>
		private Color mLineColor     = Color.LightBlue;

		/// <summary>
		/// The line thickness of the line.
		/// </summary>
		private int mLineThickness   = 1;

        /// <summary>
        /// The price channels data.
        /// </summary>
        private DataSeries mData = new DataSeries();
        #endregion

        #region constructor 

        /// <summary>
        /// The static definition exposes UPPER and LOWER as named fields for consumers of this
        /// IDataProvider.
        /// </summary>
        static PriceChannelsStudy()
        {
            DataDef = new DataDefinition("PCHAN", typeof(SMAValue));
            DataDef.AddDataField(new DataField<SMAValue, double>("UPPER", v => v.Upper));
            DataDef.AddDataField(new DataField<SMAValue, double>("LOWER", v => v.Lower));
        }

        public PriceChannelsStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            :base(chart, interval, market, restoreID, "CHAN" )
        {
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception exc)
                {
                    Tracing.ErrorTrace("PriceChannelsStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", exc);
                }
            }
        }
        #endregion

        #region parameters
        /// <summary>
        /// Display summary information.
        /// </summary>
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        /// <summary>
        /// Display channel average value.
        /// </summary>
        [PropertyConfig("Display Average Value", "Display the channel average value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayAvgSummary { get; set; } = true;

        /// <summary>
        /// Display upper and lower channel values
        /// </summary>
        [PropertyConfig("Display Channel Values", "Display the channel values.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayChannelSummary { get; set; } = true;

        /// <summary>
        /// The study bar size.
        /// </summary>
        [RequiresRole( UserRole.Standard )]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable( false )]
        public BarInterval BarSize
            {
            get { return BarInterval; }
            set { BarInterval = value; }
            }

        /// <summary>
        /// Custom label for this study.
        /// </summary>
        [PropertyConfig("Custom Label", "Custom label for this study.", 0)]
        [DefaultValue("CHAN")]
        [DefaultOverridable(false)]
        public string Label
            {
            get {  return CustomLabel; }
            set
                {
                // An empty label falls back to "CHAN", the same default the base constructor
                // receives.
                if (value == string.Empty)
                    value = "CHAN";
                CustomLabel = value;
                OnConfigChanged();
                }
            }

        /// <summary>
        /// Gets/sets the number of periods to use in the price channel calculation.
        /// </summary>
        [PropertyConfig("Periods", "The number of periods to use in computing the channel.", 1, MinValue = 1, MaxValue = 10000)]
        [DefaultValue(DefaultPeriods)]
        public int Periods
            {
            get { return mPeriods; }
            set
                {
                bool changed = (mPeriods != value);
                mPeriods = value;
                if(changed)
                    RecomputeStudy();
                OnConfigChanged();
                }
            }

        /// <summary>
        /// Gets/sets the number of periods to offset the channel
        /// </summary>
        [PropertyConfig("Offset", "The number of periods to offset the channel.", 2, MinValue = -300, MaxValue = 300)]
        [DefaultValue(DefaultOffset)]
        public int Offset
            {
            get { return mOffset; }
            set
                {
                bool changed = (mOffset != value);
                mOffset = value;
                // A change of Offset recomputes but, unlike Periods, does not raise
                // OnConfigChanged.
                if(changed)
                    RecomputeStudy();
                }
            }

        /// <summary>
        /// Gets true if the channel average line is displayed
        /// </summary>
        [PropertyConfig("Show Channel Avg Line", "Wether the channel average line is displayed or not.", 3)]
        [DefaultValue(DefaultDisplayChannelAvg)]
        public bool DisplayChannelAvg
            {
            get { return mDisplayAvgLine; }
            // Only affects painting. The midpoint is computed on the fly, so no recompute is
            // needed.
            set { mDisplayAvgLine = value; }
            }

		/// <summary>
		/// Gets/sets the color of the line to display.
		/// </summary>
		[PropertyConfig("Line Color", "The color to the lines of this study.", 4)]
		[DefaultValue(typeof(Color), "LightBlue")]
		public Color LineColor
			{
			get { return mLineColor; }
			set { mLineColor = value; }
			}

		/// <summary>
		/// Gets/sets the thickness of the lines to display.
		/// </summary>
		[PropertyConfig("Line Thickness", "The thickness of the line.", 4, MinValue = 0, MaxValue = 7)]
		[DefaultValue(1)]
		public int LineThickness
			{
            get { return mLineThickness; }
            set { mLineThickness = value; }
            }
        #endregion

        #region Study Overrides

        /// <summary>
        /// Unique id for this study.
        /// </summary>
        public override string Id {  get { return UniqueId.ToString(); } }

        /// <summary>
        /// The name of this study.  Used in auto-trendline.
        /// </summary>
        public override string StudyName { get { return string.Format("{0}({1})", Label, mPeriods); } }

        /// <summary>
        /// Gets the summary for this study, which adds the upper, lower, and midpoint for the price channel.
        /// </summary>
        protected override Summary GetSummary(DateTime time )
        {
            if(!DisplaySummary)
                return Summary.Empty;

            // With no points yet, only the icon and name are shown, e.g. "CHAN(20)".
            if (mData.Count == 0)
                return new Summary(SummaryIcon.Line, StudyName, LineColor);

            SMAValue pt = null;
            if(time != DateTime.MaxValue)
                {
                // look up the range at the specified position.
                pt = mData.GetNearestItem( time ) as SMAValue;
                }
            else
                {
                // get the last value.
                pt = mData[ mData.Count - 1 ] as SMAValue;
                }
            var vupper = GetFormattedPrice(pt.Upper);
            var vlower = GetFormattedPrice(pt.Lower);
            // The midpoint is the lower channel plus half the width: lower 100 and upper 110 give
            // 105.
            var vmiddle = GetFormattedPrice(pt.Lower + (pt.Upper - pt.Lower)/2.0);
            // build the list of display values.
            List<string> vals = new List<string>();
            // Values are listed from low to high as lower - average - upper. For example "CHAN(20)
            // 100 - 105 - 110", or only "CHAN(20) 100 - 110" when the average is off.
            if (DisplayChannelSummary)
                vals.Add(GetFormattedPrice(pt.Lower));
            if(DisplayAvgSummary)
                vals.Add(GetFormattedPrice(pt.Lower + (pt.Upper - pt.Lower)/2.0));
            if(DisplayChannelSummary)
                vals.Add(GetFormattedPrice(pt.Upper));

            // If both value options are off, the plain name is shown and no empty separator is
            // added.
            if (vals.Count > 0)
                return new Summary(SummaryIcon.Line, StudyName + " " + string.Join(" - ", vals), LineColor);

            return new Summary(SummaryIcon.Line, StudyName, LineColor);
            }

        /// <summary>
        /// Get the default study position.
        /// </summary>
        public override StudyPosition DefaultPosition {  get { return StudyPosition.Overlay; } }

        /// <summary>
        /// Create an associated value scale.  Overlay studies do not support this.
        /// </summary>
        public override IValueScale CreateValueScale() { throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies."); }

        /// <summary>
        /// Gets the price range for the specified range of data.
        /// </summary>
        /// <param name="range">The range to get the value for.</param>
        /// <returns>
        /// The price range.
        /// </returns>
        public override Range<double> GetScaleValueRange(TimeRange range)
            {
            Range<double> value = new Range<double>();
            // Widens the price scale so that both channel lines stay inside the visible vertical
            // range.
            foreach (SMAValue pt in mData.PointsBetween(range))
                {
                Range<double> r = new Range<double>(pt.Upper, pt.Lower);
                value = value.Expanded(r);
                }
            return value;
            }

        public override TimeRange GetTimeRange()
            {
            return mData.SeriesTimeRange;
            }

        /// <summary>
        /// The number of points prior to a bar which need to be calculated.
        /// </summary>
        public override int PreceedingIntervals {  get { return 0; } } 

        /// <summary>
        /// Update the price channel.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            // With no points, everything is computed from bar 0. Otherwise the work resumes at the
            // bar index stored in the last point.
            if (mData.Count == 0)
            {
                ComputeStudy(null);
            }
            else
            {
                SMAValue pt = mData.GetLastItem() as SMAValue;
                ComputeStudy(pt);
            }
        }
        
        /// <summary>
        /// Recompute the price channels.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            // The series is cleared before the full pass so points from an earlier Periods or
            // Offset cannot remain mixed with the new ones.
            mData.Clear();
            ComputeStudy(null);
        }
        
        /// <summary>
        /// Paint the price channels chart plot.
        /// </summary>
        /// <param name="p">The PaintArgs struct containing all of the paint information.</param>
        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        /// <summary>
        /// Resets the study to its original state.  Typically used when the data source resets.
        /// </summary>
        protected override void OnResetStudy()
        {
            mData.Clear();
        }
        #endregion

        #region IConfigurable2 Members

        public string ObjectName {  get { return StudyName; } }

        public string ObjectId {  get { return Id; } }

        /// <summary>
        /// Get the category on the parent panel for this study.
        /// </summary>
        public string Category { get { return Panel.Category; } }

        public IConfigCategory ConfigCategory { get { return new SimpleConfigCategory( UniqueId, StudyName); } }

        public bool FilterProperty(string propertyname)
            {
            return IsPropertyFiltered(propertyname);
            }

        public bool IsEnabled(string propertyname)
            {
            if ((propertyname == "DisplayAvgSummary")
                ||(propertyname == "DisplayChannelSummary"))
                return DisplaySummary;
            return IsPropertyEnabled(propertyname);
            }
        #endregion

        #region drawing

        private void DrawChartPlot(PaintArgs p)
        {
            // clear the hit cache if the canvas was buffered since we're going to regenerate ALL of the visible points
            if (p.IsBuffered)
                ClearHitCache();

            // Exits after clearing the hit cache, so a buffered repaint with nothing to draw
            // leaves no stale hit regions.
            if (p.PlotRange.IsEmpty || mData.Count == 0)
                return;

            GraphicsState state = p.Graphics.Save();
            try
            {
                using( DisposableCollection gc = new DisposableCollection() )
                    {
                    // The band brush and the band line pen are created and disposed with the
                    // collection but are not used for drawing here.
                    Brush band = new SolidBrush(Color.White);
                    gc.Add(band);
                    Pen bandLine = new Pen(Color.Black);
                    gc.Add(bandLine);

                    Pen upperLower = new Pen(mLineColor, mLineThickness);
                    upperLower.EndCap = LineCap.Round;
                    gc.Add(upperLower);

                    // The midline shares the color and thickness of the channel lines and is told
                    // apart by its dotted dash style.
                    Pen Avg = new Pen(mLineColor, mLineThickness);
                    Avg.DashStyle = DashStyle.Dot;
                    Avg.EndCap = LineCap.Round;
                    gc.Add(Avg);

                    SMAValue last = null;
                    SMAValue begin = mData.GetLastItem() as SMAValue;

                    // A buffered paint draws every segment up to the last point and stops there.
                    // The segment ending at the last point, which can change while its bar is
                    // open, is drawn on the unbuffered paint.
                    if (p.IsBuffered)
                    {
                        // draw all visible points
                        foreach (SMAValue pt in mData.PointsBetween(p.PlotRange))
                        {
                            if (pt == begin)
                                break;

                            // The first visible point only seeds the segment start, so n visible
                            // points give n-1 segments.
                            if (last == null)
                            {
                                // cache the initial point value.
                                last = pt;
                                continue;
                            }
                            // Positions are rounded to whole pixels because DrawLine and
                            // LineRegion take integer coordinates here.
                            int prevPos = (int)Math.Round( (double)p.TimeScale.GetTimePosition( last.Time ), 0);
                            int thisPos = (int)Math.Round( (double)p.TimeScale.GetTimePosition( pt.Time ), 0);

                            int prevupper = (int)Math.Round( (double)p.ValueScale.ValuePosition(last.Upper), 0);
                            int thisupper = (int)Math.Round( (double)p.ValueScale.ValuePosition(pt.Upper), 0);
                            int prevlower = (int)Math.Round( (double)p.ValueScale.ValuePosition(last.Lower), 0);
                            int thislower = (int)Math.Round( (double)p.ValueScale.ValuePosition(pt.Lower), 0);
                            int prevAvg = (int)Math.Round((double)p.ValueScale.ValuePosition(last.Lower + (last.Upper - last.Lower) / 2.0), 0);
                            int thisAvg = (int)Math.Round((double)p.ValueScale.ValuePosition(pt.Lower + (pt.Upper - pt.Lower) / 2.0), 0);

                            p.Graphics.DrawLine( upperLower, prevPos, prevupper, thisPos, thisupper);
                            p.Graphics.DrawLine( upperLower, prevPos, prevlower, thisPos, thislower);
                            if (mDisplayAvgLine)
                            p.Graphics.DrawLine(Avg, prevPos, prevAvg, thisPos, thisAvg);

                            last = pt;
                            // Each drawn segment is also registered as a hit region, so the line
                            // can be picked with the mouse.
                            RegisterObjectRegion(new LineRegion( prevPos, prevupper, thisPos, thisupper));
                            RegisterObjectRegion(new LineRegion( prevPos, prevlower, thisPos, thislower));
                            if (mDisplayAvgLine)
                                RegisterObjectRegion(new LineRegion(prevPos, prevAvg, thisPos, thisAvg));
                        }
                    }
                    else
                    {
                        // draw the last incomplete line.
                        last = mData.GetLastItem() as SMAValue;
                        if (last != null)
                        {
                            // The last segment runs from the point before the last one to the last
                            // one. It is drawn only if some part of that time span is visible.
                            SMAValue prev = mData.GetPreceedingItem(last.Time) as SMAValue;
                            if (prev != null)
                            {
                                TimeRange r = new TimeRange(prev.Time, last.Time);
                                if (p.PlotRange.Intersects(r))
                                {
                                    int prevPos = (int)Math.Round( (double)p.TimeScale.GetTimePosition( prev.Time ), 0);
                                    int thisPos = (int)Math.Round( (double)p.TimeScale.GetTimePosition( last.Time ), 0);

                                    int prevupper = (int)Math.Round( (double)p.ValueScale.ValuePosition(prev.Upper), 0);
                                    int thisupper = (int)Math.Round( (double)p.ValueScale.ValuePosition(last.Upper), 0);
                                    int prevlower = (int)Math.Round( (double)p.ValueScale.ValuePosition(prev.Lower), 0);
                                    int thislower = (int)Math.Round( (double)p.ValueScale.ValuePosition(last.Lower), 0);
                                    int prevAvg = (int)Math.Round((double)p.ValueScale.ValuePosition(prev.Lower + (prev.Upper - prev.Lower) / 2.0), 0);
                                    int thisAvg = (int)Math.Round((double)p.ValueScale.ValuePosition(last.Lower + (last.Upper - last.Lower) / 2.0), 0);

                                    p.Graphics.DrawLine( upperLower, prevPos, prevupper, thisPos, thisupper);
                                    p.Graphics.DrawLine( upperLower, prevPos, prevlower, thisPos, thislower);
                                    if (mDisplayAvgLine)
                                        p.Graphics.DrawLine(Avg, prevPos, prevAvg, thisPos, thisAvg);

                                    RegisterObjectRegion(new LineRegion( prevPos, prevupper, thisPos, thisupper));
                                    RegisterObjectRegion(new LineRegion( prevPos, prevlower, thisPos, thislower));
                                    if (mDisplayAvgLine)
                                        RegisterObjectRegion(new LineRegion(prevPos, prevAvg, thisPos, thisAvg));
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                Tracing.ErrorTrace("PriceChannelStudy.DrawChartPlot(), Render error. {0}", exc);
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }
        #endregion

        #region calculation

        /// <summary>
        /// Builds channel points from startpt's bar index, or from bar 0 when startpt is null. The
        /// window for bar idx covers bars idx-Offset-Periods through idx-Offset-1, so at offset 0
        /// the current bar is left out. Example: Periods 20 and Offset 0 give upfront 1. The first
        /// point is at bar 20 and covers bars 0 through 19.
        /// </summary>
        private void ComputeStudy(SMAValue startpt)
        {
            int beginning = 0;
            int upfront = mOffset+1;
            if (startpt != null)
            {
                // start on the latest bar that we put into the price channel study.
                // since updates may result from a partial bar or an additional price during an open bar.
                beginning = startpt.DataIndex;
            }
            // BeginUpdate and EndUpdate bracket the whole batch, and EndUpdate runs in finally
            // even when the compute fails.
            mData.BeginUpdate();
            try
            {
                int barCount = this.BarData.Count;
                // accumulate and remove incomplete bars as necessary.
                for (int idx = beginning; idx < barCount; idx++)
                {
                    IBarDataPoint dp = BarData[idx];

                    // A point is produced only once enough earlier bars exist for a full window.
                    // With Periods 20 and Offset 2, upfront is 3 and the first point is at bar 22,
                    // covering bars 0 through 19.
                    if (idx >= mPeriods + upfront -1 && idx < barCount + upfront )
                    {
                        IBarDataPoint pt = BarData[idx-upfront];

                        // get the highest high and lowest low for a periods count.
                        double upper = pt.High;
                        double lower = pt.Low;
                        for (int i = 1; i < mPeriods; i++)
                        {
                            pt = BarData[idx-upfront - i];
                            upper = pt.High > upper ? pt.High : upper;
                            lower = pt.Low < lower ? pt.Low : lower;
                        }
                        // The point is stamped with the current bar's time, not the time of the
                        // window, so the channel is drawn shifted forward by the offset.
                        mData.AddDataPoint(new SMAValue(dp.Time, upper, lower, idx));
                    }
                }
            }
            catch (Exception exc)
            {
                Tracing.ErrorTrace("PriceChannelStudy.ComputeStudy(), Compute failed. {0}", exc);
            }
            finally
            {
                mData.EndUpdate();
            }
        }
        #endregion

        #region IDataProvider Members

        /// <summary>
        /// The definition of this data.
        /// </summary>
        public DataDefinition DataDefinition { get { return DataDef; } }

        /// <summary>
        /// The source of the data for this provider.
        /// </summary>
        public IDataSource Data { get { return mData; } }

        /// <summary>
        /// Notification
        /// </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        #endregion
        }
}
