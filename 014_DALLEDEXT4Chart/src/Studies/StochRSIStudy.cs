/*
 * Turns a bar series into a Stochastic RSI oscillator and draws it in its own panel. A BarRSI
 * built from the study's bar provider supplies RSI values. ComputeStudy slides a window of Periods
 * RSI values over them and stores where the current RSI sits between the window's low and high, as
 * a value from 0 to 1, in a DataSeries. The study exposes that series to other consumers through
 * IDataProvider and forwards its update events. OnUpdateStudy resumes the computation from the
 * last stored point, while OnRecomputeStudy rebuilds the RSI and starts again from the first bar.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;

using Newtonsoft.Json;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
    [Study("StochRSI", "StochRSI", StudyType.Indicator, StudyCategory.Oscillator,
        Description = "Oscillator that measures the level of RSI relative to its range over a set period of time.",
         Enabled = true)]
    [Configurable("StochRSI", "Oscillator that measures the level of RSI relative to its range over a set period of time.", UserDefaults = true)]
    class StochRSIStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        /// <summary>
        /// Raised with this study as sender whenever mData reports a change, through
        /// OnDataSourceUpdated.
        /// </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        /// <summary>
        /// One oscillator point; DataIndex is the position in the RSI series it came from, so an
        /// update can resume from there.
        /// </summary>
        class StochRSIValue : IDataPointValue
        {
            readonly DateTime mTime;
            public readonly double StochRSI;
            public readonly int DataIndex;
            public StochRSIValue(DateTime time, double stochrsi, int idx)
            {
                mTime = time;
                StochRSI = stochrsi;
                DataIndex = idx;
            }
            public double Value { get { return StochRSI; } }
            public DateTime Time { get { return mTime; } }

            /// <summary>
            /// The untyped source value is the whole record rather than the number, so field
            /// accessors in DataDef can read StochRSI from it.
            /// </summary>
            object IDataSourceValue.Value { get { return this; } }
        }

        static readonly DataDefinition DataDef;
        Color mLineColor = Color.DarkBlue;
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        int mLineThickness = 1;
        Color mFillColor = Color.LightBlue;
        Color mScaleColor = Color.Black;
        int mPeriods = 14;
        [PropertyConfig("Display Oscillator Value", "Display the oscillator value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayOscSummary { get; set; } = true;
        /// <summary>
        /// Created lazily by OnUpdateStudy and replaced by OnRecomputeStudy, because its period is
        /// fixed when it is constructed.
        /// </summary>
        BarRSI mRSI = null;

        // chart data
        DataSeries mData = new DataSeries();

        public StochRSIStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, "StochRSI")
        {
            // Relays series changes as this study's own DataSourceUpdated event.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                // Subscriber exceptions are caught and traced here, so a failing handler does not
                // break the update that raised the event.
                try { DataSourceUpdated(this, e); }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StochRSIStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        [PropertyConfig("Bar Interval", "Bar size for this study.", 0, Restorable = false)]
        [DefaultOverridable(false)]
        [RequiresRole(UserRole.Standard)]
        public BarInterval BarSize
        {
            get { return BarInterval; }
            set { BarInterval = value; }
        }

        [PropertyConfig("Custom Label", "Custom label for this study.", 0)]
        [DefaultValue("StochRSI")]
        [DefaultOverridable(false)]
        public string Label 
        { 
            get { return CustomLabel; }
            set 
            {
                // An empty label falls back to the default; any other value, including whitespace,
                // is kept as given.
                if (value == String.Empty)
                    value = "StochRSI";
                CustomLabel = value;
                OnConfigChanged();
            }
        }


        [PropertyConfig("Periods", "The number of periods to compute the StochRSI over.", 0, MinValue = 1.0, MaxValue = 500.0)]
        [DefaultValue(14)]
        public int Periods
        { 
            get { return mPeriods; }
            set
            {
                // The series is rebuilt only when the window size actually changes, but listeners
                // are told of the configuration change either way.
                bool recompute = !(mPeriods == value);
                mPeriods = value;
                if (recompute)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("Line Color", "The color to draw the StochRSI line.", 0)]
        [DefaultValue(typeof(Color), "DarkBlue")]
        public Color LineColor 
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }

        [PropertyConfig("Line Thickness", "The thickness of the line.", 0, MinValue = 0.0, MaxValue = 7.0)]
        [DefaultValue(1)]
        public int LineThickness 
        {
            get { return mLineThickness; }
            set { mLineThickness = value;} 
        }

        [PropertyConfig("Fill Color", "The color to fill overbought/oversold regions.", 0)]
        [DefaultValue(typeof(Color), "LightBlue")]
        public Color FillColor 
        {
            get { return mFillColor; }
            set { mFillColor = value; }
        }

        [PropertyConfig("Scale Color", "The color to draw the overbought/oversold lines.", 0)]
        [DefaultValue(typeof(Color), "Black")]
        public Color ScaleColor 

        {
            get { return mScaleColor; }
            set { mScaleColor = value; }
        }

        public override string Id { get { return UniqueId.ToString(); } }
        public override string StudyName { get { return String.Format("{0}({1})", Label, mPeriods); } }

        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty;
            // With no data, or with the value display off, the summary shows only the name and
            // period.
            if(mData.Count == 0 || !DisplayOscSummary)
                return new Summary(SummaryIcon.Area, StudyName, LineColor);
            StochRSIValue v = null;
            // DateTime.MaxValue asks for the latest point; any other time picks the point nearest
            // to it.
            if (time != DateTime.MaxValue)
            {
                v = mData.GetNearestItem(time) as StochRSIValue;
            }
            else
            {
                v = mData[mData.Count-1] as StochRSIValue;
            }
            // With Label "StochRSI", 14 periods and a value of 0.4567, the text reads
            // "StochRSI(14)  0.457".
            return new Summary(SummaryIcon.Area, String.Format("{0}  {1:N3}", StudyName, v.StochRSI), LineColor);
        }

        public override StudyPosition DefaultPosition { get { return StudyPosition.Separate; } }

        public override IValueScale CreateValueScale()
        {
            ValueScaleOptions opt = new ValueScaleOptions();
            opt.BehaviorOptions |= ScaleBehavior.ScaleTight;
            var scale = new ValueScale(Panel, opt);
            scale.Decimals = 1;
            return scale;
        }

        /// <summary>
        /// Every computed value lies within the min and max of its own window, so the scale is
        /// fixed at 0 to 1 for any time range.
        /// </summary>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            return new Range<double>(0, 1);
        }

        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        /// <summary>
        /// One span of periods feeds the RSI and a second feeds the high/low window, so 14 periods
        /// asks for 28 earlier bars.
        /// </summary>
        public override int PreceedingIntervals { get { return 2*mPeriods; } }  /* lookback from extremes */

        protected override void OnUpdateStudy()
        {
            // On the first update the RSI is built and fully computed; afterwards it is only
            // brought up to date with new bars.
            if (mRSI == null)
            {
                BarDataProvider lb = BarDataProvider;
                mRSI = new BarRSI(lb, mPeriods);
                mRSI.ReCompute();
            }
            else
                mRSI.Update();

            if (mData.Count == 0)
                ComputeStudy(null);
            else
            {
                // Resuming from the last stored point avoids rescanning the whole RSI history on
                // each update.
                StochRSIValue rec = mData.GetLastItem() as StochRSIValue;
                ComputeStudy(rec);
            }
        }

        protected override void OnRecomputeStudy()
        {
            BarDataProvider lb = BarDataProvider;
            // A fresh BarRSI picks up the current Periods value, and passing null restarts the
            // oscillator at RSI index 0.
            mRSI = new BarRSI(lb, mPeriods);
            mRSI.ReCompute();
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

        public string ObjectName { get { return StudyName; } }
        public string ObjectId { get { return Id; } }
        public string Category { get { return Panel.Category; } }
        public IConfigCategory ConfigCategory { get { return Panel.ConfigCategory; } }
        public bool FilterProperty(string propertyname) { return IsPropertyFiltered(propertyname); }
        public bool IsEnabled(string propertyname)
        {
            if(propertyname == "DisplayOscSummary")
                return DisplaySummary;
            return IsPropertyEnabled(propertyname);
        }

        public DataDefinition DataDefinition {
            get { return DataDef; }
        }

        static StochRSIStudy()
        {
            // Registers one numeric field, shown with three decimals; DrawChartPlot looks it up by
            // the same "StochRSI" name.
            DataDef = new DataDefinition("StochRSI", typeof(StochRSIValue));
            DataDef.AddDataField(new DataField<StochRSIValue, double>("StochRSI", v => v.StochRSI, true, "{0:N3}"));
        }

        public IDataSource Data {  
            get { return mData; }
        }

        void DrawChartPlot(PaintArgs p)
        {
            if (p.IsBuffered)
                ClearHitCache();

            // At least two points are needed before a line can be drawn.
            if (p.PlotRange.IsEmpty || mData.Count < 2)
                return;

            // The graphics state is saved and restored in finally, so settings changed while
            // drawing do not carry over to later painting, even after an error.
            var state = p.Graphics.Save();
            try
            {
                // Every pen and brush is added to the collection, so all of them are disposed when
                // the block ends.
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    Pen linepen = new Pen(mLineColor, mLineThickness) { EndCap = LineCap.Round };
                    disposables.Add(linepen);
                    // The dashed scale pen and the solid scale pen are passed to DrawWavePlot in
                    // the opposite order from how they are created here.
                    Pen scalepen1 = new Pen(mScaleColor) { DashStyle = DashStyle.Dash };
                    disposables.Add(scalepen1);
                    Pen scalepen2 = new Pen(mScaleColor);
                    disposables.Add(scalepen2);
                    Brush fillbrush = new SolidBrush(mFillColor);
                    disposables.Add(fillbrush);
                    this.DrawWavePlot(p, linepen, scalepen2, scalepen1, fillbrush, mData, DataDefinition["StochRSI"], 0.5, 0.8, 0.2);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("StochRSIStudy.DrawChartPlot(), Painting error. {0}", ex.ToString());
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }
        void ComputeStudy(StochRSIValue startpt)
        {
            // Nothing is computed until the RSI has at least one full window of values.
            if (mRSI == null || mRSI.Data.Count < mPeriods)
                return;

            int start = 0;

            // current queue
            Queue queue = new Queue();

            // BeginUpdate and EndUpdate bracket all additions, and EndUpdate runs in finally even
            // if the computation throws.
            mData.BeginUpdate();
            try
            {
                if (startpt != null)
                {
                    // When resuming, the up to Periods-1 RSI values before the resume index are
                    // loaded first, so the window is full again when that index is reached.
                    start = startpt.DataIndex;
                    for (int i = Math.Max(0, start - mPeriods + 1); i < start; i++)    // load queue
                    {
                        BarRSI.RSIValue rsi = mRSI.Data[i] as BarRSI.RSIValue;
                        queue.Enqueue(rsi.RSI);
                    }
                }
                for (int i = start; i < mRSI.Data.Count; i++)
                {
                    BarRSI.RSIValue rsi = mRSI.Data[i] as BarRSI.RSIValue;
                    queue.Enqueue(rsi.RSI);
                    // Dropping the oldest value keeps the window at Periods entries; no point is
                    // produced until the window first fills.
                    if (queue.Count > mPeriods) queue.Dequeue();
                    if (queue.Count == mPeriods)
                    {
                        // Both scans start from the oldest queued value and cover the whole
                        // window.
                        double maxrsi = (double)queue.Peek();
                        foreach (double r in queue)
                            maxrsi = Math.Max(maxrsi, r);
                        double minrsi = (double)queue.Peek();
                        foreach (double r in queue)
                            minrsi = Math.Min(minrsi, r);
                        // A flat window, where high equals low, gives the midpoint 0.5 instead of
                        // dividing by zero.
                        double stochrsi = 0.5;
                        if(maxrsi != minrsi)
                            stochrsi = (rsi.RSI - minrsi) / (maxrsi - minrsi);
                        // Each point keeps the RSI bar's time and its index i for later
                        // resumption.
                        mData.AddDataPoint(new StochRSIValue(rsi.Time, stochrsi, i));
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("StochRSI.ComputeStudy(), Computation failed. {0}", ex);
            }
            finally
            {
                mData.EndUpdate();
            }
        }
    }
}
