using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Bollinger Band Width study.
    /// </summary>
    [Study("BBW", "Bollinger Band Width", StudyType.Indicator, StudyCategory.PriceAndVolume,
        Description = "Shows the width between the Bollinger Bands, which represents the expanding and contracting of the bands based on recent volatility.",
        Enabled = true)]
    [Configurable("BBW", "Bollinger Band Width", UserDefaults = true)]
    internal class BollingerBandWidthStudy : Study, IConfigurable2, IConfigurable
    {
        #region Config Properties

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display Width Value", "Display the BB width value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayBBWidthSummary { get; set; } = true;

        #endregion Config Properties

        // Config
        private MAPriceType mPriceType = MAPriceType.Closing;
        private int mPeriods = 20;
        private double mDeviations = 2.0;
        private Color mLineColor = Color.Green;
        private int mLineThickness = 1;

        // Data
        private DataSeries mData = new DataSeries();

        /// <summary>
        /// Creates the Bollinger Band Width study instance.
        /// </summary>
        public BollingerBandWidthStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, "BBW")
        {
        }

        #region Properties

        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize
        {
            get { return BarInterval; }
            set { BarInterval = value; }
        }

        /// <summary>
        /// Custom text to label this study as.
        /// </summary>
        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("BBW")]
        [DefaultOverridable(false)]
        public string Label
        {
            get { return CustomLabel; }
            set
            {
                // Ensure label is never empty, reset to default if it is
                if (value == String.Empty)
                    value = "BBW";
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        /// <summary>
        /// Which price to use in computing the Bollinger Bands.
        /// </summary>
        [PropertyConfig("Price Type", "The price to use in computing the Bollinger Bands [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].")]
        [DefaultValue(MAPriceType.Closing)]
        public MAPriceType PriceType
        {
            get { return mPriceType; }
            set
            {
                // The study is recomputed only when the price type actually changes, because a
                // recompute clears and rebuilds the whole series.
                bool recompute = (mPriceType != value);
                mPriceType = value;
                if (recompute)
                    this.RecomputeStudy();
            }
        }

        /// <summary>
        /// How many periods to chart.
        /// </summary>
        [PropertyConfig("Periods", "The number of periods to use in computing the moving average.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(20)]
        public int Periods
        {
            get { return mPeriods; }
            set
            {
                // The same check applies here: assigning the current period count again does not
                // trigger a rebuild.
                bool recompute = (mPeriods != value);
                mPeriods = value;
                if (recompute)
                    this.RecomputeStudy();
                OnConfigChanged();
            }
        }

        /// <summary>
        /// How many standard deviations to chart above and below the simple moving average.
        /// </summary>
        [PropertyConfig("Std Deviations", "The number of standard deviations to chart above and below the moving average.",
                        MinValue = 0.0, MaxValue = 20.0, ValueIncrement = 0.25, DisplayDecimals = 2)]
        [DefaultValue(2.0)]
        public double StdDeviations
        {
            get { return mDeviations; }
            set
            {
                bool recompute = (mDeviations != value);
                mDeviations = value;
                if (recompute)
                    this.RecomputeStudy();
                OnConfigChanged();
            }
        }

        /// <summary>
        /// The color of the lines to chart.
        /// </summary>
        [PropertyConfig("Line Color", "The color to draw the lines of this study.")]
        [DefaultValue(typeof(Color), "Green")]
        public Color LineColor
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }

        /// <summary>
        /// The thickness of the lines to chart.
        /// </summary>
        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7)]
        [DefaultValue(1)]
        public int LineThickness
        {
            get { return mLineThickness; }
            set { mLineThickness = value; }
        }

        /// <summary>
        /// Unique identifier for the study.
        /// </summary>
        public override string Id
        {
            get { return UniqueId.ToString(); }
        }

        /// <summary>
        /// The display name of the study.
        /// </summary>
        public override string StudyName
        {
            get { return String.Format("{0}({1}/{2})", Label, mPeriods, mDeviations); }
        }

        #endregion Properties

        #region Overriden Methods

        /// <summary>
        /// Returns summary information to be displayed on the chart.
        /// </summary>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty;
            else
            {
                // If we don't have data, return a basic summary that won't include data.
                if (mData.Count == 0 || !DisplayBBWidthSummary)
                    return new Summary(SummaryIcon.Line, StudyName, LineColor);

                // Retrieve the nearest data value
                BBValue m = null;
                // DateTime.MaxValue asks for the latest point; any other time takes the point
                // nearest to it.
                if (time != DateTime.MaxValue)
                    m = mData.GetNearestItem(time) as BBValue;
                else
                    // Retrieve the last bar.
                    m = mData.GetLastItem() as BBValue;

                // Produce summary data to display on the chart.
                return new Summary(SummaryIcon.Line, String.Format("{0} {1:N0}", StudyName, m.Value), LineColor);
            }
        }

        /// <summary>
        /// This study is displayed in its own panel under the chart
        /// </summary>
        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Separate; }
        }
        public override DALLEDEX.T4Chart.Scales.IValueScale CreateValueScale()
        {
            ValueScaleOptions options = new ValueScaleOptions();
            // A tight scale is requested so that the panel's vertical range follows the width
            // values themselves.
            options.BehaviorOptions |= ScaleBehavior.ScaleTight;
            ValueScale scale = new ValueScale(this.Panel,options);
            return scale;
        }

        /// <summary>
        /// Retrieves the range of values to display on the panel's vertical scale.
        /// </summary>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            // The whole series' value range is returned, whatever time range is asked for.
            return mData.SeriesValueRange;
        }

        /// <summary>
        /// Retrieves the range of time within which this study has data points.
        /// </summary>
        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        /// <summary>
        /// Returns the number of intervals required before plotting the study, i.e.
        /// how many data points do we have to skip before plotting the first data point.
        /// </summary>
        public override int PreceedingIntervals
        {
            // We don't plot until we have a sufficient number of data points to compute the initial SMA.
            get { return Periods; }
        }

        /// <summary>
        /// Computes the study for the entire range of data.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            // With an empty series the computation starts from the first bar. Otherwise it
            // continues from the last computed point and leaves the earlier points in place.
            if (mData.Count == 0)
                this.ComputeStudy(null);
            else
            {
                // Continue from the last computed point
                BBValue lastbb = mData.GetLastItem() as BBValue;
                ComputeStudy(lastbb);
            }
        }

        /// <summary>
        /// Recomputes the study for the entire range of data. This occurs when the study configuration is changed by the user.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            // Restart from beginning
            mData.Clear();
            ComputeStudy(null);
        }

        /// <summary>
        /// Handler for paint events on the study.
        /// </summary>
        public override void Paint(PaintArgs p)
        {
            // Draw the study
            DrawChartPlot(p);
        }

        /// <summary>
        /// Called when chart data is reset.
        /// </summary>
        protected override void OnResetStudy()
        {
            // Clear data
            mData.Clear();
        }

        #endregion Overriden Methods

        #region IConfigurable Members

        /// <summary>
        /// Returns a name for the object type
        /// </summary>
        public string ObjectName
        {
            get { return this.StudyName; }
        }

        /// <summary>
        /// Returns an identifier for the object being configured.
        /// </summary>
        public string ObjectId
        {
            get { return this.Id; }
        }

        /// <summary>
        /// The category of the config group.
        /// </summary>
        public string Category
        {
            get { return Panel.Category; }
        }

        /// <summary>
        /// The category for the configuration object, must be in the recognized format.
        /// </summary>
        public IConfigCategory ConfigCategory
        {
            get { return this.Panel.ConfigCategory; }
        }

        /// <summary>
        /// Filters properties in the config panel.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            return base.IsPropertyFiltered(propertyname);
        }

        /// <summary>
        /// Determines if a particular property is available for configuration/edit.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            // The width summary can only be edited while the summary as a whole is switched on.
            if (propertyname == "DisplayBBWidthSummary")
                return DisplaySummary;

            return base.IsPropertyEnabled(propertyname);
        }

        #endregion ObjectConfigurable Members

        #region Public Methods

        /// <summary>
        /// Returns the data series
        /// </summary>
        public DataSeries DataSeries
        {
            get { return mData; }
        }

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        /// Draws the study to the chart panel using the specified clipping region and time-mapping scheme.
        /// </summary>
        private void DrawChartPlot(PaintArgs p)
        {
            // Clear the summary info area
            if (p.IsBuffered)
                ClearHitCache();

            // Ensure we have data to paint
            if (p.PlotRange.IsEmpty || mData.Count == 0)
                return;

            // The graphics state is restored in finally, so a failed render leaves the caller's
            // Graphics unchanged.
            GraphicsState oldstate = p.Graphics.Save();
            try
            {
                // Create the pen we will use to draw the width line.
                using (DisposableCollection objs = new DisposableCollection())
                {
                    // Create pen to draw the lines with.
                    Pen smapen = new Pen(mLineColor, (float)mLineThickness);
                    smapen.EndCap = LineCap.Round;
                    objs.Add(smapen);

                    // Trace the width line from the beginning of the RenderDateRange, to the end
                    BBValue prevbb = null;
                    BBValue lastbb = mData.GetLastItem() as BBValue;

                    // A buffered paint draws every segment in the plot range except the one ending
                    // at the last point. An unbuffered paint draws only that final segment, so
                    // each new bar redraws just the tail of the line.
                    if (p.IsBuffered)
                    {
                        foreach (BBValue bb in mData.PointsBetween(p.PlotRange))
                        {
                            // Stop before the last point. Its segment and the hit region for it
                            // are handled by the unbuffered branch below.
                            if (bb == lastbb)
                                break;

                            // The first point in range only sets the start of the line; drawing
                            // begins with the second point.
                            if (prevbb == null)
                                prevbb = bb;
                            else
                            {
                                int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(prevbb.Time), 0);
                                int x2 = (int)Math.Round(p.TimeScale.GetTimePosition(bb.Time), 0);

                                int y1 = (int)Math.Round(p.ValueScale.ValuePosition(prevbb.Value), 0);
                                int y2 = (int)Math.Round(p.ValueScale.ValuePosition(bb.Value), 0);

                                // Draw the width line between the previous item and this one
                                p.Graphics.DrawLine(smapen, x1, y1, x2, y2);
                                RegisterObjectRegion( new LineRegion(x1, y1, x2, y2));


                                prevbb = bb;
                            }
                        }
                    }
                    else
                    {
                        // Draw the study, starting with the last point (or first if no-range is being painted), and painting all the data to the right of that,
                        // this puts all the drawing work towards the end of the array.

                        // Go back one item (if there is an item before the last one) and paint from that.
                        prevbb = mData.GetPreceedingItem(lastbb.Time) as BBValue;
                        // A single data point has no preceding item, so no segment can be drawn
                        // for it.
                        if (prevbb != null)
                        {
                            TimeRange lastrange = new TimeRange(prevbb.Time, lastbb.Time);

                            // Perform draw if the last line intersects the render range
                            if (p.PlotRange.Intersects(lastrange))
                            {
                                // Get the horizontal pixels from which to start drawing the line
                                int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(prevbb.Time), 0);
                                int x2 = (int)Math.Round(p.TimeScale.GetTimePosition(lastbb.Time), 0);

                                // Get the vertical pixels from which to start drawing the line
                                int y1 = (int)Math.Round(p.ValueScale.ValuePosition(prevbb.Value), 0);
                                int y2 = (int)Math.Round(p.ValueScale.ValuePosition(lastbb.Value), 0);

                                // Draw the line between the last two points
                                p.Graphics.DrawLine(smapen, x1, y1, x2, y2);
                                RegisterObjectRegion( new LineRegion(x1, y1, x2, y2));

                                // Postprocessing for line graphs: If the bar interval of the study is not the same as the chart
                                // render interval, then the line has not been extended, so we will extend it manually.
                                if (!BarInterval.Equals(p.ChartInterval) && (p.LastBarTime > lastbb.Time))
                                {
                                    // Get the horizontal pixels from which to start drawing the line
                                    x1 = (int)Math.Round(p.TimeScale.GetTimePosition(lastbb.Time), 0);
                                    x2 = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);

                                    // Get the vertical pixels from which to start drawing the line
                                    y1 = (int)Math.Round(p.ValueScale.ValuePosition(lastbb.Value), 0);
                                    y2 = (int)Math.Round(p.ValueScale.ValuePosition(lastbb.Value), 0);

                                    // Draw the line from the last point to the last bar
                                    p.Graphics.DrawLine(smapen, x1, y1, x2, y2);

                                    // Register a line from the right most plotted point, to the current study summary point.
                                    RegisterObjectRegion( new LineRegion(x1, y1, x2, y2));
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("BollingerBandWidthStudy.DrawChartPlot(), Render failed. {0}", ex);
            }
            finally
            {
                p.Graphics.Restore(oldstate);
            }
        }

        /// <summary>
        /// Computes the Bollinger Band Width from the start, or from the provided point.
        /// </summary>
        private void ComputeStudy(BBValue startpt)
        {
            // With fewer bars than Periods no window can be filled, and nothing is added to the
            // series.
            if (BarData.Count < mPeriods)
                return;

            // Process data from the start, or from the provided point
            int startidx = 0;
            double accum = 0.0;
            if (startpt != null)
            {
                // Resuming starts at the last stored point's own index, so that bar is processed
                // again and its price is added back onto the stored Accum. With Periods 3 and
                // prices 10, 11, 12, the point at index 2 stores 33 - 12 = 21, and on resume 21 +
                // 12 gives 33 again.
                startidx = startpt.DataIndex;
                accum = startpt.Accum;
            }

            // Begin adding items in a batch, updates are likely to come slowly
            mData.BeginUpdate();
            try
            {
                // Step through the data, performing computations for the study
                for (int l = startidx; l < BarData.Count; l++)
                {
                    IBarDataPoint bar = BarData[l];
                    double barprice = GetBarPrice(bar);
                    accum += barprice;

                    // Can we start compiling the moving average?
                    if (l >= (mPeriods - 1))
                    {
                        // Compute the simple moving average for the first item
                        double sma = accum / (double)mPeriods;

                        // compute the deviation
                        double deviation = 0;
                        // This is a sample standard deviation, dividing by Periods - 1. With a
                        // single period there is nothing to divide by, so the deviation and the
                        // width stay 0.
                        if (mPeriods > 1)
                        {
                            // The squared differences are recomputed over the whole window on
                            // every bar, so each new point costs Periods price reads.
                            for (int i = 0; i < mPeriods; i++)
                                deviation += Math.Pow(GetBarPrice(BarData[l - i]) - sma, 2);
                            deviation /= ((double)mPeriods-1);
                            deviation = Math.Sqrt(deviation);
                        }
                        // Width is the distance from the lower band to the upper band: mDeviations
                        // standard deviations on each side, hence the factor of 2. With
                        // StdDeviations 2.0 and a deviation of 1.5 the width is 2.0 * 1.5 * 2 =
                        // 6.0. Accum is stored as the running sum without this bar, so a resume
                        // that re-adds this bar's price rebuilds the same window.
                        mData.AddDataPoint(new BBValue(bar.Time, sma, deviation, accum-barprice, mDeviations * deviation * 2.0, l));


                        // Pop the first item from the data accumulator...
                        accum -= GetBarPrice(BarData[l - mPeriods + 1]);
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("BollingerBandWidthStudy.ComputeStudy(), Computation failed. {0}", ex);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Returns the Bar Price to use...
        /// </summary>
        private double GetBarPrice(IBarDataPoint bar)
        {
            // Any price type not listed below falls back to the closing price.
            double barprice = bar.Close;
            switch (mPriceType)
            {
                case MAPriceType.Opening:
                    barprice = bar.Open;
                    break;
                case MAPriceType.High:
                    barprice = bar.High;
                    break;
                case MAPriceType.Low:
                    barprice = bar.Low;
                    break;
                case MAPriceType.Closing:
                    barprice = bar.Close;
                    break;
                case MAPriceType.Average:
                    barprice = (bar.High + bar.Low) / 2.0;
                    break;
                case MAPriceType.Typical:
                    barprice = (bar.High + bar.Low + bar.Close) / 3.0;
                    break;
                case MAPriceType.Weighted:
                    // The close is counted twice, so the closing price carries double weight. For
                    // example, high 12, low 8 and close 10 give (12 + 8 + 10 + 10) / 4 = 10.
                    barprice = (bar.High + bar.Low + bar.Close + bar.Close) / 4.0;
                    break;
            }

            return barprice;
        }

        #endregion Private Methods

        #region Public Classes

        /// <summary>
        /// BBValue class represents each band width point in the chart.
        /// </summary>
        public class BBValue : IDataPointValue
        {
            object DALLEDEX.T4Chart.DataProvider.IDataSourceValue.Value { get { return this; } }
            private readonly DateTime mTime;
            public readonly double SMA;
            public readonly double StdDev;
            /// <summary>
            /// Accum is the sum of the Periods - 1 prices before this bar, not the full window sum.
            /// </summary>
            public readonly double Accum;
            public readonly double Width;
            /// <summary>
            /// DataIndex is the bar index the point was computed at, which lets the computation
            /// resume from this point.
            /// </summary>
            public readonly int DataIndex;

            public BBValue(DateTime time, double sma, double std, double acc, double width, int idx)
            {
                this.mTime = time;
                this.SMA = sma;
                this.StdDev = std;
                this.Accum = acc;
                this.Width = width;
                this.DataIndex = idx;
            }

            public double Value
            {
                get { return Width; }
            }

            public DateTime Time
            {
                get { return mTime; }
            }
        }

        #endregion Public Classes
    }
}
