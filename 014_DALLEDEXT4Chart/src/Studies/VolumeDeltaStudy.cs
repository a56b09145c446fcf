/*
 * Computes a per-bar volume delta (volume at offer minus volume at bid) from the chart's bar data
 * and draws it as candlesticks in its own panel. ComputeStudy fills the private series mData with
 * VBValue records. It starts from scratch after a recompute or reset, or from the last stored
 * point on an update, and can chain each bar's open onto the previous close to accumulate daily or
 * across all bars. The same series is published through IDataProvider with a static
 * DataDefinition, and its update events are re-raised under this study. Painting splits into a
 * buffered pass for every point but the newest and an unbuffered pass for that newest point.
 * CreateValueScale must run before AccumMethod is changed, because the setter edits the scale it
 * created.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using static System.Math;

namespace DALLEDEX.T4Chart.Studies
{
    [Study("V Delta", "Volume Delta", StudyType.Indicator, StudyCategory.PriceAndVolume,
        Description = "Displays an advanced breakdown of volume.", Enabled = true)]
    [Configurable("Volume Delta", "Displays an advanced breakdown of volume.", UserDefaults = true)]
    [SupportsPiggyback("PiggybackMA")]
    internal class VolumeDeltaStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        #region DataDefinition

        /// <summary>
        /// Shared by every instance: describes the columns that data consumers can read from each
        /// VBValue in the published series.
        /// </summary>
        private static readonly DataDefinition DataDef;

        static VolumeDeltaStudy()
        {
            // Each field reads a member of the VBValue record itself, which is why
            // IDataSourceValue.Value returns the record rather than a number.
            DataDef = new DataDefinition("Volume Delta", typeof(VBValue));
            DataDef.AddDataField(new DataField<VBValue, double>("Delta (D)", v => v.Delta, false, "", false, true));
            DataDef.AddDataField(new DataField<VBValue, double>("(D) Open", v => v.Open, false, "", false, true));
            DataDef.AddDataField(new DataField<VBValue, double>("(D) High", v => v.High, false, "", false, true));
            DataDef.AddDataField(new DataField<VBValue, double>("(D) Low", v => v.Low, false, "", false, true));
            DataDef.AddDataField(new DataField<VBValue, double>("(D) Close", v => v.Close, true, "", false, true));
            DataDef.AddDataField(new DataField<VBValue, int>("AccIdx", v => v.AccIndex, false, "", false, true));
      }

        #endregion

        /// <summary>
        /// None plots each bar's own delta from zero; Daily chains deltas within one trade date and
        /// restarts on a new date; All chains every bar into one running total.
        /// </summary>
        public enum AccumulateMethod { [System.ComponentModel.Description("None")] None, [System.ComponentModel.Description("Daily")] Daily, [System.ComponentModel.Description("All")] All }

        #region VBValue

        /// <summary>
        /// Immutable point of the delta series. Open, High, Low and Close are the candlestick shape
        /// in delta units, not prices.
        /// </summary>
        class VBValue : IDataPointValue
        {
            private readonly DateTime mTime;
            public readonly DateTime TradeDate;
                
            public readonly int Delta;
            public readonly int Open;
            public readonly int High;
            public readonly int Low;
            public readonly int Close;
            /// <summary>
            /// Position of the source bar in BarData, used by ComputeStudy to restart from this bar
            /// on the next update.
            /// </summary>
            public readonly int DataIndex;
            /// <summary>
            /// Step count within an accumulation run: 0 for the first bar of a run, +1 per chained
            /// bar; with AccumulateMethod.None it holds the bar index instead.
            /// </summary>
            private readonly int mAccIdx;

            public VBValue(DateTime time, DateTime tradedate, int delta, int open, int high, int low, int close, int idx, int accidx)
            {
                TradeDate = tradedate;
                mTime = time;
                Delta = delta;
                Open = open;
                High = high;
                Low = low;
                Close = close;
                DataIndex = idx;
                mAccIdx = accidx;
            }

            /// <summary>
            /// The numeric value seen through IDataPointValue is the raw per-bar delta, even when
            /// the candle shows accumulated values.
            /// </summary>
            public double Value
            {
                get { return Delta; }
            }

            public DateTime Time
            {
                get { return mTime; }
            }

            object IDataSourceValue.Value
            {
                get { return this; }
            }

            public int AccIndex { get { return mAccIdx; } }
        }

        #endregion

        #region Properties

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [System.ComponentModel.DefaultValue(true)]
        public bool DisplaySummary { set; get; } = true;

        /// <summary>
        /// Only editable while DisplaySummary is true; see IsEnabled.
        /// </summary>
        [PropertyConfig("Display Delta Value", "Display the volume delta value.", CustomGroup = "Summaries")]
        [System.ComponentModel.DefaultValue(true)]
        public bool DisplayDeltaSummary { set; get; } = true;

        public VolumeDeltaStudy(ChartPanel panel, BarInterval interval, IMarket market, string restoreID)
            : base(panel, interval, market, restoreID, "V Delta")
        {
            // Forwards series updates so subscribers of DataSourceUpdated see this study as the
            // sender.
            mData.DataSourceUpdated += (o, e) => OnDataSourceUpdated(e);
        }

        public VolumeDeltaStudy(BarDataSeries series)
            : base(series)
        {
            mData.DataSourceUpdated += (o, e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Exceptions thrown by subscribers are traced and swallowed, so a failing listener cannot
        /// break the series update that raised the event.
        /// </summary>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch(Exception ex)
                {
                    Tracing.ErrorTrace("VolumeDeltaStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// Holds the computed points in bar order; ComputeStudy writes to it, while painting,
        /// scaling, summaries and data consumers read from it.
        /// </summary>
        private DataSeries<VBValue> mData = new DataSeries<VBValue>();
        public AccumulateMethod mAccumulate = AccumulateMethod.None;

        private CandlestickType mRisingCandlestickType = CandlestickType.Solid;
        private Color mRisingColor = Color.Black;
        
        private CandlestickType mFallingCandlestickType = CandlestickType.Solid;
        private Color mFallingColor = Color.Red;
        
        /// <summary>
        /// Always true here, so bar width follows the time scale's interval size in GetBarWidth.
        /// </summary>
        private bool mScaleBarWidths = true;
        /// <summary>
        /// Set only in CreateValueScale; AccumMethod reads it to switch zero-crossing behaviour.
        /// </summary>
        private ValueScale mValueScale = null;

        [PropertyConfig("Accumulate Method", "Method to use for accumulating the delta values.")]
        [System.ComponentModel.DefaultValue(AccumulateMethod.None)]
        public AccumulateMethod AccumMethod
        {
            get { return mAccumulate; }
            // Changing the method flips whether the scale must include zero and asks the panel to
            // refresh its studies, so the series can be rebuilt with the new chaining. Setting the
            // same value again does nothing.
            set
            {
                if (mAccumulate != value)
                {
                    mAccumulate = value;
                    if (mAccumulate == AccumulateMethod.None)
                        mValueScale.ScaleOptions.BehaviorOptions |= ScaleBehavior.ScaleCrossesZero;
                    else
                        mValueScale.ScaleOptions.BehaviorOptions &= ~ScaleBehavior.ScaleCrossesZero;

                    Panel.RefreshStudies();
                }
            }
        }

        [PropertyConfig("Rising Candlestick", "How to paint the rising candlestick.")]
        [System.ComponentModel.DefaultValue(CandlestickType.Solid)]
        public CandlestickType RisingCandlestickType
        {
            get { return mRisingCandlestickType; }
            set { mRisingCandlestickType = value; }
        }

        [PropertyConfig("Rising Color", "The color to draw the bar when the opening price is smaller than or equal to the closing price.")]
        [System.ComponentModel.DefaultValue(typeof(Color), "Black")]
        public Color RisingColor
        {
            get { return mRisingColor; }
            set { mRisingColor = value; }
        }

        [PropertyConfig("Falling Candlestick", "How to paint the falling candlestick.")]
        [System.ComponentModel.DefaultValue(CandlestickType.Solid)]
        public CandlestickType FallingCandlestickType
        {
            get { return mFallingCandlestickType; }
            set { mFallingCandlestickType = value; }
        }

        [PropertyConfig("Falling Color", "The color to draw the bar when the opening price is larger than the closing price.")]
        [System.ComponentModel.DefaultValue(typeof(Color), "Red")]
        public Color FallingColor
        {
            get { return mFallingColor; }
            set { mFallingColor = value; }
        }

        public override string Id
        {
            get { return UniqueId.ToString(); }
        }

        public override string StudyName
        {
            // An empty custom label falls back to the default short name; a null label is not the
            // empty string, so it would be returned as is.
            get { return (CustomLabel == string.Empty) ? "V Delta" : CustomLabel; }
        }

        #endregion

        #region Summary

        /// <summary>
        /// time equal to DateTime.MaxValue asks for the newest point; any other time uses the point
        /// nearest to it.
        /// </summary>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty; // don't display a summary

            // With no data, or with the delta text turned off, only the study name is shown.
            if (mData.Count == 0 || !DisplayDeltaSummary)
                return new Summary(SummaryIcon.Bar, StudyName);

            VBValue pt = null;
            if (time != DateTime.MaxValue)
                pt = mData.GetNearestItem(time);
            else
                pt = mData.GetLastItem();
            
            // In accumulating modes the open and high are also shown, because the close alone is a
            // running total rather than this bar's delta.
            if (mAccumulate == AccumulateMethod.None)
                return new Summary(SummaryIcon.Bar, $"{StudyName}  delta: {pt.Delta}");
            else
                return new Summary(SummaryIcon.Bar, $"{StudyName}  delta: {pt.Delta}, open: {pt.Open}, high: {pt.High}");
        }

        #endregion

        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Separate; }
        }

        /// <summary>
        /// In None mode every bar starts at zero, so the scale is made to cross zero; accumulated
        /// totals can sit far from zero, so that behaviour is removed.
        /// </summary>
        public override IValueScale CreateValueScale()
        {
            var options = new ValueScaleOptions() { };
            this.mValueScale = new ValueScale(Panel, options);
            mValueScale.OptionalFeatures |= ScaleOptitionalFeatures.EnableOptimalScaleOption | ScaleOptitionalFeatures.EnableLogScaleOption;

            if (mAccumulate == AccumulateMethod.None)
                mValueScale.ScaleOptions.BehaviorOptions |= ScaleBehavior.ScaleCrossesZero;
            else
                mValueScale.ScaleOptions.BehaviorOptions &= ~ScaleBehavior.ScaleCrossesZero;

            return mValueScale;
        }

        /// <summary>
        /// Because High and Low are the larger and smaller of Open and Close, the range spans the
        /// candle bodies. In None mode every body starts at 0, so the range always includes zero.
        /// </summary>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            Range<double> minmax = new Range<double>();
            foreach (VBValue pt in mData.PointsBetween(range))
            {
                Range<double> r = new Range<double>(pt.Low, pt.High);
                minmax = minmax.Expanded(r);
            }

            return minmax;
        }

        public override TimeRange GetTimeRange()
        {
            return BarData.SeriesTimeRange;
        }

        /// <summary>
        /// Zero earlier bars are requested: a bar's delta depends only on its own volumes and on
        /// points already stored in mData.
        /// </summary>
        public override int PreceedingIntervals
        {
            get { return 0; }
        }

        /// <summary>
        /// On an update, computation restarts at the last stored point's bar, so that bar is
        /// recomputed (it may still be changing) along with any bars added after it.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            if (mData. Count == 0)
                ComputeStudy(null);
            else
                ComputeStudy(mData.GetLastItem());
        }

        /// <summary>
        /// Clears the series first so ComputeStudy(null) rebuilds every point from bar 0 with the
        /// current settings.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            mData.Clear();
            ComputeStudy(null);
        }

        public override void Paint(PaintArgs p)
        {
            // Draw the plot
            this.DrawBarChartPlot(p);

            // Draw the zero line
            this.DrawZeroLine(p);
        }

        /// <summary>
        /// Drops the points without recomputing; the next update starts again from bar 0 because
        /// the series is empty.
        /// </summary>
        protected override void OnResetStudy()
        {
            mData.Clear();
        }

        #region IConfigurable Members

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

        /// <summary>
        /// The delta-value option is greyed out whenever the whole summary is hidden.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            if (propertyname == "DisplayDeltaSummary")
                return DisplaySummary;
            return IsPropertyEnabled(propertyname);
        }

        #endregion

        #region Computation

        /// <summary>
        /// startpt null means rebuild from bar 0 with no earlier total; otherwise processing
        /// resumes at startpt's bar index. Only in an accumulating mode, and only past bar 0, is
        /// the stored point before startpt's time fetched to continue the running total.
        /// </summary>
        private void ComputeStudy(VBValue startpt)
        {
            int start = 0;
            VBValue previous = null;
            if (startpt != null)
            {
                start = startpt.DataIndex;
                if (mAccumulate != AccumulateMethod.None && start > 0)
                {
                    previous = mData.GetPreceedingItem(startpt.Time);
                }
            }

            // BeginUpdate and EndUpdate bracket the batch of added points; the finally block ends
            // the update even if computation fails, and points added before a failure stay in the
            // series.
            mData.BeginUpdate();
            try
            {
                for (int i = start; i < BarData.Count; i++)
                {
                    IBarDataPoint pt = BarData[i];

                    // Example: 120 contracts at the offer and 80 at the bid give delta +40; more
                    // volume at the bid gives a negative delta.
                    int delta = pt.VolumeAtOffer - pt.VolumeAtBid;
                    int open = 0;
                    // The default candle runs from 0 to the delta, which is the None layout and
                    // also the first bar of any accumulation run.
                    int close = delta;

                    // Accumulating modes start a run at step 0; None keeps the bar index here.
                    int accidx = (mAccumulate == AccumulateMethod.None ? i : 0);

                    int high = Math.Max(open, close);
                    int low = Math.Min(open, close);
                    // Example, Daily with deltas +5 then -3 on one trade date: the first bar has
                    // no previous point, so open 0, close 5, high 5, low 0, step 0; the second has
                    // open 5, close 2, high 5, low 2, step 1. A bar on a new trade date falls
                    // through and starts again at 0.
                    if (mAccumulate == AccumulateMethod.All && previous != null)
                    {
                        open = previous.Close;
                        close = previous.Close + delta;
                        accidx = previous.AccIndex + 1;
                        high = Math.Max(open, close);
                        low = Math.Min(open, close);
                    }
                    else if (mAccumulate == AccumulateMethod.Daily && previous != null && previous.TradeDate == pt.TradeDate )
                    {
                        open = previous.Close;
                        close = previous.Close + delta;
                        accidx = previous.AccIndex + 1;
                        high = Math.Max(open, close);
                        low = Math.Min(open, close);
                    }

                    // Low and High only ever come from Open and Close, so the candles have no
                    // wicks beyond their bodies.
                    VBValue v = new VBValue(pt.Time, pt.TradeDate, delta, open, high, low, close, i, accidx);
                    mData.AddDataPoint(v);
                    // The point just built becomes the base for chaining the next bar.
                    previous = v;
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("VolumeBreakdownStudy.ComputeStudy(), Computation failed. {0}", ex);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        #endregion

        #region IDataProvider

        /// <summary>
        /// Raised through OnDataSourceUpdated whenever mData reports an update.
        /// </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        public DataDefinition DataDefinition
        {
            get { return DataDef; }
        }

        public IDataSource Data
        {
            get { return mData; }
        }

        #endregion

        #region Rendering

        /// <summary>
        /// A buffered pass redraws the static part of the plot and a non-buffered pass draws only
        /// the newest point, so a changing last bar can be redrawn without repainting the rest.
        /// </summary>
        private void DrawBarChartPlot(PaintArgs p)
        {
            // Hit regions are rebuilt by RenderBar during the buffered pass, so the old ones are
            // cleared before redrawing.
            if (p.IsBuffered)
                ClearHitCache();

            BarDataSeries series = BarData;
            if (p.PlotRange.IsEmpty || mData.Count == 0)
                return;

            // The graphics state is saved so the SmoothingMode change cannot leak to other
            // studies; it is restored in finally even after a render error.
            GraphicsState savedstate = p.Graphics.Save();
            try
            {
                p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;

                using (DisposableCollection disposables = new DisposableCollection())
                {
                    Brush sbrush = new SolidBrush(Color.White);
                    disposables.Add(sbrush);

                    Pen spen = new Pen(Color.Black);
                    disposables.Add(spen);

                    // Stock pens are shared objects, so they are not placed in the disposables
                    // collection, unlike the brushes created here.
                    Pen risingpen = Pens.Black;
                    Pen fallingpen = Pens.Black;

                    Brush fallingbrush = new SolidBrush(mFallingColor);
                    disposables.Add(fallingbrush);
                    Brush risingbrush = new SolidBrush(mRisingColor);
                    disposables.Add(risingbrush);

                    // Example: an interval size of 11 pixels gives a bar width of 8 and a half
                    // width of 4.
                    float barwidth = GetBarWidth(p.TimeScale.IntervalSize, mScaleBarWidths);
                    float halfwidth = (float)Math.Floor((barwidth) / 2.0f);

                    VBValue lastpoint = mData.GetLastItem();

                    if (p.IsBuffered)
                    {
                        foreach (VBValue pt in mData.PointsBetween(p.PlotRange))
                        {
                            // The enumeration stops at the newest point, which the unbuffered pass
                            // draws; this relies on the newest point coming last in the
                            // enumeration.
                            if (pt == lastpoint)
                                break; // we will render the last item as part of the unbuffered plot element

                            // A negative result selects the falling colour and candle type;
                            // zero-delta bars count as falling (see GetRisingOrFalling).
                            int risingorfalling = GetRisingOrFalling(pt);
                            Pen usepen = (risingorfalling < 0) ? risingpen : fallingpen;
                            Brush usebrush = (risingorfalling < 0) ? fallingbrush : risingbrush;
                            CandlestickType candlesticktype = (risingorfalling < 0) ? this.mFallingCandlestickType : this.mRisingCandlestickType;

                            // Time and values are converted to pixel positions and rounded to
                            // whole pixels before drawing.
                            int tpos = (int)Math.Round(p.TimeScale.GetTimePosition(pt.Time), 0);
                            int highpos = (int)Math.Round(p.ValueScale.ValuePosition(pt.High), 0);
                            int lowpos = (int)Math.Round(p.ValueScale.ValuePosition(pt.Low), 0);
                            int openpos = (int)Math.Round(p.ValueScale.ValuePosition(pt.Open), 0);
                            int closepos = (int)Math.Round(p.ValueScale.ValuePosition(pt.Close), 0);
                            
                            RenderBar(p.Graphics, usepen, usebrush, candlesticktype, barwidth, halfwidth, tpos, highpos, lowpos, openpos, closepos);

                        }
                    }
                    else
                    {
                        // only the "last" item, but within the plotrange

                        if (p.PlotRange.Contains(lastpoint.Time))
                        {
                            // Same drawing steps as the buffered loop, applied to the newest point
                            // only when its time is inside the visible range.
                            int risingorfalling = GetRisingOrFalling(lastpoint);
                            Pen usepen = (risingorfalling < 0) ? risingpen : fallingpen;
                            Brush usebrush = (risingorfalling < 0) ? fallingbrush : risingbrush;
                            CandlestickType candlesticktype = (risingorfalling < 0) ? this.mFallingCandlestickType : this.mRisingCandlestickType;

                            int tpos = (int)Math.Round(p.TimeScale.GetTimePosition(lastpoint.Time), 0);
                            int highpos = (int)Math.Round(p.ValueScale.ValuePosition(lastpoint.High), 0);
                            int lowpos = (int)Math.Round(p.ValueScale.ValuePosition(lastpoint.Low), 0);
                            int openpos = (int)Math.Round(p.ValueScale.ValuePosition(lastpoint.Open), 0);
                            int closepos = (int)Math.Round(p.ValueScale.ValuePosition(lastpoint.Close), 0);

                            RenderBar(p.Graphics, usepen, usebrush, candlesticktype, barwidth, halfwidth, tpos, highpos, lowpos, openpos, closepos);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("VolumeBreakdownStudy.DrawBarChartPlot(), Render failed. {0}", ex);
            }
            finally
            {
                p.Graphics.Restore(savedstate);
            }
        }

        /// <summary>
        /// Returns -1 for falling and 1 for rising.
        /// </summary>
        private int GetRisingOrFalling(VBValue pt)
        {
            int risingorfalling = 1;
            // Because Low is the smaller of Open and Close, a flat bar (Open equal to Close)
            // always also has Low equal to Close, so every zero-delta bar is treated as falling.
            if (pt.Open > pt.Close || (pt.Open == pt.Close && pt.Low == pt.Close))
                risingorfalling = -1;
            else
                risingorfalling = 1;
            return risingorfalling;
        }

        /// <summary>
        /// Draws one candle in pixel coordinates and registers its vertical extent as a hit region.
        /// Pixel positions can be in either vertical order, so ranges are normalised before
        /// comparisons.
        /// </summary>
        private void RenderBar(Graphics g, Pen pen, Brush barbrush, CandlestickType candlesticktype, float intervalwidth, float halfwidth, int tpos, int highpos, int lowpos, int openpos, int closepos)
        {
            // Line candles, and bodies thinner than one pixel, are drawn as a single vertical line
            // from high to low.
            if (candlesticktype == CandlestickType.Line || Math.Abs(openpos - closepos) < 1)
            {
                g.DrawLine(pen, tpos, highpos, tpos, lowpos);
            }
            else
            {
                Range<int> hl = new Range<int>(highpos, lowpos);
                Range<int> oc = new Range<int>(openpos, closepos);
                hl = hl.Normalized();
                oc = oc.Normalized();

                // Draws only the wick parts that stick out above or below the body; with the
                // bodies computed here these are usually empty.
                if (hl.Start < oc.Start)
                {
                    g.DrawLine(pen, (float)tpos, (float)hl.Start, (float)tpos, (float)oc.Start);
                }
                if (oc.End < hl.End)
                {
                    g.DrawLine(pen, (float)tpos, (float)oc.End, (float)tpos, (float)hl.End);
                }
            }

            // The hit region always spans high to low, whatever style was drawn.
            RegisterObjectRegion(new LineRegion(tpos, highpos, tpos, lowpos));
            // A body one pixel tall or more is filled only for Solid candles and is always
            // outlined. The rectangle starts at the smaller pixel position, so its height is
            // positive.
            if (Math.Abs(closepos - openpos) >= 1.0f)
            {
                if (openpos < closepos)
                {
                    if (candlesticktype == CandlestickType.Solid)
                        g.FillRectangle(barbrush, (float)(tpos - halfwidth), openpos, intervalwidth, closepos - openpos);

                    g.DrawRectangle(pen, (float)(tpos - halfwidth), openpos, intervalwidth, closepos - openpos);
                }
                else if (openpos > closepos)
                {
                    if (candlesticktype == CandlestickType.Solid)
                        g.FillRectangle(barbrush, tpos - halfwidth, (float)closepos, intervalwidth, (float)(openpos - closepos));

                    g.DrawRectangle(pen, tpos - halfwidth, (float)closepos, intervalwidth, (float)(openpos - closepos));
                }
            }
            else
            {
                // A flat bar becomes a horizontal tick at the close, bar-wide; when the half width
                // rounds to zero, a half-pixel vertical stroke keeps it visible.
                if (halfwidth >= 0.5f )
                    g.DrawLine(pen, tpos - halfwidth, closepos, tpos + halfwidth, closepos);
                else
                    g.DrawLine(pen, tpos, closepos - 0.25f, tpos, closepos + 0.25f);
            }
        }

        /// <summary>
        /// Returns a fixed 4 pixels when scaling is off; otherwise about 80% of the interval after
        /// a 2-pixel gap.
        /// </summary>
        public static float GetBarWidth(float intervalsize, bool scale)
        {
            float barwidth = 4.0f;
            if (scale)
            {
                // Example: interval 10 gives floor(0.8 * 8) = 6; interval 2 gives 0, so the half
                // width is 0 and flat bars fall back to the short vertical stroke.
                barwidth = (float)Math.Floor(0.8f * (intervalsize - 2.0f));
                // Rounds an odd width up to the next even number (7 becomes 8), so the half width
                // used to centre the bar is a whole number.
                barwidth = barwidth + (barwidth % 2f);
            }
            return barwidth;
        }

        #endregion

    }
}
