/*
 * Computes and draws a TRIX oscillator from the bar data's closing prices. Two parallel chains are
 * built, each of three exponential moving averages feeding a percent-change step. One uses the
 * TRIX periods and one uses the signal periods, and only the TRIX chain's percent change is handed
 * mData, the series this class exposes as a data provider. OnUpdateStudy builds both chains on its
 * first call and afterwards updates every stage in order, OnRecomputeStudy rebuilds them, and
 * OnResetStudy tears them down. Painting, summaries and scale ranges all read the two
 * percent-change results.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.ComponentModel;
using System.Linq;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies {
    /// <summary>
    /// Registers the class as an oscillator indicator and as a configurable object whose settings
    /// can be saved as user defaults.
    /// </summary>
    [Study("TRIX", "TRIX", StudyType.Indicator, StudyCategory.Oscillator,
        Description = "Displays the % rate-of-change of a triple exponentially smoothed moving average of a future's closing price.",
        Enabled = true)]
    [Configurable("TRIX", "Displays a TRIX study.", 
        UserDefaults = true)]
    class TRIXStudy : Study, IConfigurable2, IConfigurable, IDataProvider {
        #region Member Variables
        /// <summary>
        /// Smoothing length for all three TRIX moving averages; setting it through TRIXPeriods
        /// triggers a full recompute.
        /// </summary>
        private int mTRIXPeriods = 15;
        private int mSignalLinePeriods = 9;
        private Color mTRIXLineColor = Color.LightGreen;
        private Color mSignalLineColor = Color.Black;
        private int mTRIXLineThickness = 1;
        private int mSignalLineThickness = 1;
        /// <summary>
        /// First stage smooths the closing price, the second smooths the first stage's output and
        /// the third smooths the second's; all stay null until the first OnUpdateStudy and again
        /// after a reset.
        /// </summary>
        private MovingAverage mEMA1 = null;
        private MovingAverage mEMA2 = null;
        private MovingAverage mEMA3 = null;
        /// <summary>
        /// Percent change of the third smoothed series, which is the plotted TRIX line.
        /// </summary>
        private PctChg mPctChg = null;
        /// <summary>
        /// Signal chain built the same way but with mSignalLinePeriods, and its percent change is
        /// given no output series.
        /// </summary>
        private MovingAverage mEMASig1 = null;
        private MovingAverage mEMASig2 = null;
        private MovingAverage mEMASig3 = null;
        private PctChg mPctChgSig = null;
        /// <summary>
        /// Created once and never reassigned, so the event subscription made in each constructor
        /// stays attached; it is passed to each new TRIX PctChg and cleared on reset.
        /// </summary>
        private DataSeries mData = new DataSeries();
        #endregion

        #region Configuration
        /// <summary>
        /// When false, GetSummaries returns an empty list and IsEnabled disables the three summary
        /// sub-options.
        /// </summary>
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.",
            CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Arrange Vertically", "Whether to display the summaries vertically or on a single line.",
            CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool ArrangeSummariesVertically { get; set; } = true;

        [PropertyConfig("Display TRIX Value", "Display the TRIX value.",
            CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayTRIXSummary { get; set; } = true;

        [PropertyConfig("Display Signal Values", "Display the signal line values.",
            CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySignalSummary { get; set; } = true;
        #endregion

        #region Constructors
        /// <summary>
        /// Forwards mData's update events so that consumers of this study as an IDataProvider are
        /// told when the TRIX series changes.
        /// </summary>
        public TRIXStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, string.Empty) {
            // initialize
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public TRIXStudy(BarDataSeries series)
            : base(series) {
            // initialize
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }
        #endregion

        #region Event Forwarding
        /// <summary>
        /// Re-raises the update with this study as the sender; a handler exception is logged
        /// instead of rethrown, so it does not reach the code that updated mData.
        /// </summary>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e) {
            if (DataSourceUpdated != null) {
                try {
                    DataSourceUpdated(this, e);
                }
                catch (Exception exc) {
                    Tracing.ErrorTrace("TRIXStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", exc);
                }
            }
        }
        #endregion

        #region Properties
        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("")]
        [DefaultOverridable(false)]
        public string Label {
            // Reads back the custom label only; an empty label leaves StudyName to show the
            // generated TRIX(n,m) name.
            get { return CustomLabel; }
            // Only changes the displayed name; no recompute is needed because the data does not
            // depend on the label.
            set { 
                CustomLabel = value;
            }
        }

        [PropertyConfig("TRIX Periods", "The number of periods to use for the triple-smoothed exponential moving average.",
            MinValue = 1, MaxValue = 10000)]
        [DefaultValue(15)]
        public int TRIXPeriods {
            get { return mTRIXPeriods; }
            set {
                // Compared before assigning so that setting the same value again skips rebuilding
                // all eight computation stages.
                var recompute = mTRIXPeriods != value;
                mTRIXPeriods = value;
                if(recompute) { RecomputeStudy();  }
            }
        }

        [PropertyConfig("Signal Line Periods", "The number of periods to use in computing the signal line.",
            MinValue = 1, MaxValue = 10000)]
        [DefaultValue(9)]
        public int SignalLinePeriods {
            get { return mSignalLinePeriods; }
            set {
                var recompute = mSignalLinePeriods != value;
                mSignalLinePeriods = value;
                if (recompute) { RecomputeStudy(); }
            }
        }

        [PropertyConfig("TRIX Line Color", "The color to draw the TRIX line.")]
        [DefaultValue(typeof(Color), "LightGreen")]
        public Color TRIXLineColor {
            get { return mTRIXLineColor; }
            set { mTRIXLineColor = value; }
        }

        [PropertyConfig("TRIX Line Thickness", "The thickness of the TRIX line.",
           MinValue = 1, MaxValue = 7)]
        [DefaultValue(1)]
        public int TRIXLineThickness {
            get { return mTRIXLineThickness; }
            set { mTRIXLineThickness = value; }
        }

        [PropertyConfig("Signal Line Color", "The color to draw the signal line.")]
        [DefaultValue(typeof(Color), "Black")]
        public Color SignalLineColor {
            get { return mSignalLineColor; }
            set { mSignalLineColor = value; }
        }

        [PropertyConfig("Signal Line Thickness", "The thickness of the signal line.",
           MinValue = 1, MaxValue = 7)]
        [DefaultValue(1)]
        public int SignalLineThickness {
            get { return mSignalLineThickness; }
            set { mSignalLineThickness = value; }
        }
        #endregion

        #region Overrides
        public override string Id { get { return UniqueId.ToString(); } }

        public override string StudyName {
            get {
                if (CustomLabel == string.Empty) {
                    return string.Format("TRIX({0},{1})", mTRIXPeriods, mSignalLinePeriods);
                }
                else {
                    return CustomLabel;
                }
            }
        }

        /// <summary>
        /// Looks up the TRIX and signal values at the nearest item to the given time, or at the
        /// last item when time is DateTime.MaxValue. With defaults 15 and 9 and vertical layout,
        /// this yields two entries such as "TRIX(15,9) 0.123" and "Sig: 0.045"; on a single line it
        /// yields "TRIX(15,9) 0.123, 0.045".
        /// </summary>
        public override List<Summary> GetSummaries(DateTime time, double? value, bool forceNoVertical) {
            // initialize
            List<Summary> summaries = new List<Summary>();

            // check if displaying summary
            if(!DisplaySummary) { return summaries;  }

            // check for valid data
            if(mPctChg == null || mPctChg.Data.Count == 0) {
                // Before any TRIX data exists, only the study name is shown, so the legend still
                // has an entry.
                summaries.Add(new Summary(SummaryIcon.Line, StudyName, this.TRIXLineColor));
                return summaries;
            }

            // get pct change object
            PctChg.PctChgValue pctChg = null;
            // DateTime.MaxValue is the marker for "latest value" rather than a real timestamp.
            if(time != DateTime.MaxValue) {
                pctChg = mPctChg.Data.GetNearestItem(time) as PctChg.PctChgValue;
            }
            else {
                pctChg = mPctChg.Data.GetLastItem() as PctChg.PctChgValue;
            }

            // get signal pct change object
            PctChg.PctChgValue pctChgSig = null;
            // The signal value is optional, and every later use checks it for null.
            if(mPctChgSig != null) {
                if (time != DateTime.MaxValue) {
                   pctChgSig = mPctChgSig.Data.GetNearestItem(time) as PctChg.PctChgValue;
                }
                else {
                    pctChgSig = mPctChgSig.Data.GetLastItem() as PctChg.PctChgValue;
                }
            }

            // create summaries
            if(this.ArrangeSummariesVertically && !forceNoVertical) {
                if(this.DisplayTRIXSummary) {
                    summaries.Add(new Summary(SummaryIcon.Line, string.Format("{0} {1:N3}", this.StudyName, pctChg.PctChg), this.TRIXLineColor));
                }
                else {
                    summaries.Add(new Summary(SummaryIcon.Line, this.StudyName, this.TRIXLineColor));
                }
                if(this.DisplaySignalSummary && pctChgSig != null) {
                    summaries.Add(new Summary(SummaryIcon.Line, string.Format("Sig: {0:N3}", pctChgSig.PctChg), SignalLineColor));
                }
            }
            else {
                var values = new List<string>();
                if(this.DisplayTRIXSummary) {
                    values.Add(string.Format("{0:N3}", pctChg.PctChg));
                }
                if(this.DisplaySignalSummary && pctChgSig != null) {
                    values.Add(string.Format("{0:N3}", pctChgSig.PctChg));
                }
                // If both value toggles are off, the name alone is added, so this branch always
                // returns exactly one entry.
                if(values.Count > 0) {
                    summaries.Add(new Summary(SummaryIcon.Line, this.StudyName + " " + string.Join(", ", values), this.TRIXLineColor));
                }
                else {
                    summaries.Add(new Summary(SummaryIcon.Line, this.StudyName, this.TRIXLineColor));
                }
            }
            return summaries;
        }

        public override StudyPosition DefaultPosition { get { return StudyPosition.Separate; } }

        /// <summary>
        /// Requests a symmetric scale shown with two decimals, for a series that moves above and
        /// below zero.
        /// </summary>
        public override Scales.IValueScale CreateValueScale() {
            Scales.ValueScaleOptions options = new Scales.ValueScaleOptions();
            options.BehaviorOptions = ScaleBehavior.ScaleSymmetric;
            Scales.ValueScale scale = new Scales.ValueScale(this.Panel, options);
            scale.Decimals = 2;
            return scale;
        }

        /// <summary>
        /// Unions the value ranges of both percent-change series over their whole data, not limited
        /// to the requested time range; it returns Empty when neither series exists yet.
        /// </summary>
        public override Range<double> GetScaleValueRange(TimeRange range) {
            Range<double> valueRange = Range<double>.Empty;
            if(mPctChg != null) {
                var data = mPctChg.Data as DataSeries;
                valueRange = data.SeriesValueRange;
            }
            if(mPctChgSig != null) {
                var data = mPctChgSig.Data as DataSeries;
                valueRange = valueRange.Expanded(data.SeriesValueRange);
            }
            return valueRange;
        }

        /// <summary>
        /// Since mData is assigned at construction and never reassigned, this in practice returns
        /// the time span of the TRIX series alone.
        /// </summary>
        public override TimeRange GetTimeRange() {
            if(mData == null) {
                return TimeRange.Empty;
            }
            else {
                return mData.SeriesTimeRange;
            }
        }

        public override int PreceedingIntervals {
            // Warm-up bars requested before the visible range: three stacked moving averages of
            // the longer period, plus one bar for the percent change against the previous value.
            // With 15 and 9 this is Max(45, 27) + 1 = 46.
            get { return Math.Max(3 * mTRIXPeriods, 3 * mSignalLinePeriods) + 1; }
        }

        protected override void OnUpdateStudy() {
            // A null mEMA1 marks the whole set as unbuilt. Each stage is recomputed right after
            // the chain is wired, in source-to-result order, because each stage reads the output
            // of the one before it.
            if(mEMA1 == null) {
                BarDataProvider data = this.BarDataProvider;
                mEMA1 = new MovingAverage(data, data.DataDefinition["CLOSE"], MAType.EMA, mTRIXPeriods);
                mEMA2 = new MovingAverage(mEMA1, mEMA1.DataDefinition.PrimaryField, MAType.EMA, mTRIXPeriods);
                mEMA3 = new MovingAverage(mEMA2, mEMA2.DataDefinition.PrimaryField, MAType.EMA, mTRIXPeriods);
                mPctChg = new PctChg(mEMA3, mEMA3.DataDefinition.PrimaryField, mData);
                mEMA1.ReCompute();
                mEMA2.ReCompute();
                mEMA3.ReCompute();
                mPctChg.ReCompute();

                mEMASig1 = new MovingAverage(data, data.DataDefinition["CLOSE"], MAType.EMA, mSignalLinePeriods);
                mEMASig2 = new MovingAverage(mEMASig1, mEMASig1.DataDefinition.PrimaryField, MAType.EMA, mSignalLinePeriods);
                mEMASig3 = new MovingAverage(mEMASig2, mEMASig2.DataDefinition.PrimaryField, MAType.EMA, mSignalLinePeriods);
                mPctChgSig = new PctChg(mEMASig3, mEMASig3.DataDefinition.PrimaryField);
                mEMASig1.ReCompute();
                mEMASig2.ReCompute();
                mEMASig3.ReCompute();
                mPctChgSig.ReCompute();
            }
            else {
                // Incremental update in the same order as construction, so each stage sees its
                // input's newest values before computing.
                mEMA1.Update();
                mEMA2.Update();
                mEMA3.Update();
                mPctChg.Update();
                mEMASig1.Update();
                mEMASig2.Update();
                mEMASig3.Update();
                mPctChgSig.Update();
            }
        }

        /// <summary>
        /// Builds both chains again from scratch with the current period values, which is how a
        /// period change takes effect. The previous objects are replaced without being reset first.
        /// </summary>
        protected override void OnRecomputeStudy() {
            BarDataProvider data = this.BarDataProvider;
            mEMA1 = new MovingAverage(data, data.DataDefinition["CLOSE"], MAType.EMA, mTRIXPeriods);
            mEMA2 = new MovingAverage(mEMA1, mEMA1.DataDefinition.PrimaryField, MAType.EMA, mTRIXPeriods);
            mEMA3 = new MovingAverage(mEMA2, mEMA2.DataDefinition.PrimaryField, MAType.EMA, mTRIXPeriods);
            mPctChg = new PctChg(mEMA3, mEMA3.DataDefinition.PrimaryField, mData);
            mEMA1.ReCompute();
            mEMA2.ReCompute();
            mEMA3.ReCompute();
            mPctChg.ReCompute();

            mEMASig1 = new MovingAverage(data, data.DataDefinition["CLOSE"], MAType.EMA, mSignalLinePeriods);
            mEMASig2 = new MovingAverage(mEMASig1, mEMASig1.DataDefinition.PrimaryField, MAType.EMA, mSignalLinePeriods);
            mEMASig3 = new MovingAverage(mEMASig2, mEMASig2.DataDefinition.PrimaryField, MAType.EMA, mSignalLinePeriods);
            mPctChgSig = new PctChg(mEMASig3, mEMASig3.DataDefinition.PrimaryField);
            mEMASig1.ReCompute();
            mEMASig2.ReCompute();
            mEMASig3.ReCompute();
            mPctChgSig.ReCompute();
        }

        public override void Paint(PaintArgs p) {
            this.DrawChartPlot(p);
        }

        /// <summary>
        /// Resets every stage, then nulls them, so that the next OnUpdateStudy takes the rebuild
        /// branch. mData is cleared even when nothing was built.
        /// </summary>
        protected override void OnResetStudy() {
            if(mEMA1 != null) {
                mEMA1.Reset();
                mEMA2.Reset();
                mEMA3.Reset();
                mPctChg.Reset();
                mEMASig1.Reset();
                mEMASig2.Reset();
                mEMASig3.Reset();
                mPctChgSig.Reset();
                mEMA1 = null;
                mEMA2 = null;
                mEMA3 = null;
                mPctChg = null;
                mEMASig1 = null;
                mEMASig2 = null;
                mEMASig3 = null;
                mPctChgSig = null;
            }
            mData.Clear();
        }
        #endregion

        #region IConfigurable2
        public string ObjectName { get { return this.StudyName; } }
        public string ObjectId { get { return this.Id; } }
        /// <summary>
        /// Delegates to the owning panel, so these members require Panel to be set.
        /// </summary>
        public string Category { get { return this.Panel.Category; } }
        public DALLEDEX.T4Grid.Configuration.IConfigCategory ConfigCategory { get { return this.Panel.ConfigCategory; } }
        public bool FilterProperty(string propertyname) { return this.IsPropertyFiltered(propertyname); }
        /// <summary>
        /// The three summary sub-options are enabled only while DisplaySummary is on; every other
        /// property uses the base rule.
        /// </summary>
        public bool IsEnabled(string propertyname) {
            if(propertyname == "ArrangeSummariesVertically" ||
                propertyname == "DisplayTRIXSummary" || 
                propertyname == "DisplaySignalSummary") {
                return this.DisplaySummary;
            }
                return this.IsPropertyEnabled(propertyname);
        }
        #endregion

        #region IDataProvider
        /// <summary>
        /// Exposes the TRIX output series; the signal series is not available through this
        /// provider.
        /// </summary>
        public DataSeries DataSeries { get { return mData; } }
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        /// <summary>
        /// Uses PctChg's shared definition, so consumers look up fields such as "PCTCHG" by the
        /// same names as the plotting code.
        /// </summary>
        public DataDefinition DataDefinition { get { return PctChg.DataDef; } }
        public IDataSource Data { get { return mData; } }
        #endregion

        #region Helpers
        /// <summary>
        /// Clears hit-test data on buffered paints and does nothing for an empty plot range. The
        /// graphics state is saved and then restored in the finally block, so smoothing and other
        /// settings changed here do not leak to other studies.
        /// </summary>
        private void DrawChartPlot(PaintArgs p) {
            // initialize
            if(p.IsBuffered) { ClearHitCache(); }
            if(p.PlotRange.IsEmpty) { return; }
            GraphicsState saveState = p.Graphics.Save();
            try {
                try {
                    // Every pen is added to disposeList, so all are released when the using block
                    // ends, even if drawing throws.
                    using(DisposableCollection disposeList = new DisposableCollection()) {
                        // get pens
                        Pen pen = new Pen(mTRIXLineColor, mTRIXLineThickness);
                        pen.EndCap = LineCap.Round;
                        disposeList.Add(pen);
                        Pen pen2 = new Pen(mSignalLineColor, mSignalLineThickness);
                        pen2.EndCap = LineCap.Round;
                        disposeList.Add(pen2);

                        // render zero line
                        GraphicsState state = p.Graphics.Save();
                        try {
                            try {
                                p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;
                                Pen zeroPen = new Pen(Color.Black);
                                zeroPen.DashStyle = DashStyle.Dash;
                                disposeList.Add(zeroPen);
                                // Converts the value 0 to a pixel row through the value scale and
                                // rounds it to whole pixels, so the dashed line is drawn straight
                                // across the full plot width.
                                var y = (int)Math.Round(p.ValueScale.ValuePosition(0), 0);
                                p.Graphics.DrawLine(zeroPen, p.PlotRect.Left, y, p.PlotRect.Right, y);
                            }
                            catch(Exception ex) {
                                // A failure while drawing the zero line is logged and does not
                                // stop the line plots from being drawn.
                                Tracing.ErrorTrace("TRIXStudy.DrawChartPlot(), Exception during rendering: {0}", ex.ToString());
                            }
                        }
                        finally {
                            p.Graphics.Restore(state);
                        }

                        // render 2nd line plot
                        if(mPctChgSig != null) {
                            // The signal line is drawn first so that the TRIX line is painted on
                            // top of it where they overlap.
                            this.DrawLinePlot(p, pen2, mPctChgSig.Data, mPctChgSig.DataDefinition["PCTCHG"]);
                        }

                        // render 1st line plot
                        if(mPctChg != null) {
                            // Both plots read the "PCTCHG" field of their PctChg result with the
                            // pen set up for that line's color and thickness.
                            this.DrawLinePlot(p, pen, mPctChg.Data, mPctChg.DataDefinition["PCTCHG"]);
                        }
                    }
                }
                catch(Exception ex) {
                    // Any rendering exception is logged rather than rethrown, so one failing study
                    // does not abort painting of the chart.
                    Tracing.ErrorTrace("TRIXStudy.DrawChartPlot(), Exception during rendering: {0}", ex.ToString());
                }
            }
            finally {
                p.Graphics.Restore(saveState);
            }
        }
        #endregion
    }
}
