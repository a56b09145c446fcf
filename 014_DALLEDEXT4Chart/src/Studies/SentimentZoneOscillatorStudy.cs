/*
 * Computes and draws a sentiment oscillator from bar closing prices. The closing prices go through
 * an R computation, then three chained EMAs of the same length. Each bar's value is 100 × (3·EMA1
 * − 3·EMA2 + EMA3) / Periods. OnRecomputeStudy builds and fully computes that chain, OnUpdateStudy
 * advances it and resumes from the last stored point, and OnResetStudy tears it down. Results are
 * kept in mData, whose update event is re-raised as this study's DataSourceUpdated for
 * IDataProvider consumers. Paint draws a dashed zero line and then the oscillator line, and
 * GetSummary reports the value nearest the given time.
 */
using System;
using System.Drawing;

using DALLEDEX;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies.Computations;

namespace DALLEDEX.T4Chart.Studies
{
    [Study("SZO", "Sentiment Zone Oscillator (SZO)", StudyType.Indicator, StudyCategory.Oscillator,
        Description="Measures extreme bullishness and bearishness that could lead to a change in sentiment and ultimately trend in a market.",
        Enabled = true)]
    [Configurable("Sentiment Zone Oscillator", "Measures extreme bullishness and bearishness that could lead to a change in sentiment and ultimately trend in a market.", UserDefaults = true)]
    class SentimentZoneOscillatorStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        /// <summary>
        /// Used both as the length of all three EMAs and as the divisor in the oscillator formula,
        /// so changing it through Periods forces a full recompute.
        /// </summary>
        private int mPeriods = 14;

        private Color mLineColor = Color.Green;
        private int mLineThickness = 1;

        /// <summary>
        /// These four stages are created together in OnRecomputeStudy and nulled together in
        /// OnResetStudy. OnUpdateStudy checks only mR being null to decide whether the chain must
        /// be built first.
        /// </summary>
        private Computations.R mR = null;
        private Computations.MovingAverage mEMA1 = null;
        private Computations.MovingAverage mEMA2 = null;
        private Computations.MovingAverage mEMA3 = null;

        /// <summary>
        /// Created once and only ever cleared, never replaced, so the handlers attached in the
        /// constructors stay connected for the life of the study.
        /// </summary>
        private DataSeries mData = new DataSeries();

        // summaries
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [System.ComponentModel.DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display Oscillator Value", "Display the oscillator value.", CustomGroup = "Summaries")]
        [System.ComponentModel.DefaultValue(true)]
        public bool DisplayOscSummary { get; set; } = true;

        public SentimentZoneOscillatorStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, string.Empty)
        {
            // Forwards every change to mData, including a clear, to this study's DataSourceUpdated
            // subscribers.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public SentimentZoneOscillatorStudy(BarDataSeries series)
            : base(series)
        {
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Raises the DataSourceUpdated event.
        /// </summary>
        /// <param name="e">The event args.</param>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            // With no subscribers nothing is raised. A handler's exception is caught and traced so
            // it does not escape into the DataSeries update that triggered it.
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("SentimentZoneOscillatorStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// Gets or sets a custom label (overrides default label).
        /// </summary>
        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [System.ComponentModel.DefaultValue("")]
        [DefaultOverridableAttribute(false)]
        public string Label
        {
            // The getter returns the custom label only; an empty label leaves StudyName to show
            // the generated label.
            get { return CustomLabel; }
            set { CustomLabel = value; }
        }

        /// <summary>
        /// Gets or sets the periods.
        /// </summary>
        [PropertyConfig("Periods", "The number of periods to use for computation.", MinValue = 1, MaxValue = 10000)]
        [System.ComponentModel.DefaultValue(14)]
        public int Periods
        {
            get { return mPeriods; }
            set
            {
                // Assigning the current value again is a no-op; only a real change rebuilds the
                // computation chain.
                bool recompute = (mPeriods != value);
                mPeriods = value;
                if (recompute) RecomputeStudy();
            }
        }

        [PropertyConfig("Line Color", "The color to draw the line.")]
        [System.ComponentModel.DefaultValue(typeof(Color), "Green")]
        public Color LineColor
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }

        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 1, MaxValue = 7)]
        [System.ComponentModel.DefaultValue(1)]
        public int LineThickness
        {
            get { return mLineThickness; }
            set { mLineThickness = value; }
        }

        #region Study Overrides

        public override string Id
        {
            get { return UniqueId.ToString(); }
        }

        public override string StudyName
        {
            // Return the user's label, if it exists. Otherwise we build a default label
            // based on how the study was configured.
            get
            {
                // With an empty custom label and Periods of 14, the name shown is "SZO(14)".
                if (CustomLabel == string.Empty)
                    return string.Format("SZO({0})", mPeriods);
                else
                    return CustomLabel;
            }
        }

        // Provides the Summary panel
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary) return Summary.Empty;

            // Until any point exists, or when the oscillator value is hidden, the summary shows
            // only the name and line color.
            if (mData.Count == 0 || !DisplayOscSummary) // not yet...
                return new Summary(SummaryIcon.Line, StudyName, mLineColor);

            SZOValue point = null;
            // DateTime.MaxValue is treated as a request for the latest value rather than a lookup
            // by time.
            if (time != DateTime.MaxValue)
                point = mData.GetNearestItem(time) as SZOValue;
            else
                point = mData.GetLastItem() as SZOValue;

            // One decimal place, so a value of 17.857 is shown as "17.9".
            string fmtval = string.Format("{0:F1}", point.Value);
            return new Summary(SummaryIcon.Line, string.Format("{0}  {1}", StudyName, fmtval), mLineColor);
        }

        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Separate; }
        }


        /// <summary>
        /// Immutable computed point. DataIndex is the position in mEMA3.Data that produced it,
        /// which ComputeStudy uses as the place to resume on the next update.
        /// </summary>
        public class SZOValue : IDataPointValue, IDataSourceValue
        {
            readonly DateTime mTime;

            public readonly double SZO;

            public readonly int DataIndex;

            public SZOValue(DateTime time, double szoval, int idx)
            {
                mTime = time;
                this.SZO = szoval;

                this.DataIndex = idx;
            }

            public double Value
            {
                get
                {
                    return SZO;
                }
            }

            #region IDataPointValue Members

            public DateTime Time
            {
                get { return mTime; }
            }

            #endregion

            #region IDataSourceValue Members

            /// <summary>
            /// The untyped interface value returns the whole point rather than the number, while
            /// the public Value property returns the number.
            /// </summary>
            object IDataSourceValue.Value
            {
                get { return this; }
            }

            #endregion
        }

        public override IValueScale CreateValueScale()
        {
            ValueScaleOptions options = new ValueScaleOptions();
            // Requests symmetric scaling so positive and negative oscillator values are shown on
            // an even scale around zero.
            options.BehaviorOptions = ScaleBehavior.ScaleSymmetric;

            ValueScale scale = new ValueScale(Panel, options);
            scale.Decimals = 2;
            return scale;
        }

        /// <summary>
        /// The requested time range is ignored; the scale always spans the full value range of the
        /// stored series.
        /// </summary>
        public override DALLEDEX.T4Grid.Types.Range<double> GetScaleValueRange(TimeRange range)
        {
            return mData.SeriesValueRange;
        }

        public override TimeRange GetTimeRange()
        {
            return mData != null ? mData.SeriesTimeRange : TimeRange.Empty;
        }

        public override int PreceedingIntervals
        {
            get
            {
                // Three chained EMAs of mPeriods bars each, plus one bar. For example, Periods 14
                // requests 43 preceding intervals.
                return (3 * mPeriods) + 1;
            }
        }

        protected override void OnUpdateStudy()
        {
            // With no chain yet, everything is built and computed from scratch. Otherwise each
            // stage is updated in chain order, because each EMA reads the output of the stage
            // before it.
            if (mR == null)
            {
                OnRecomputeStudy();
            }
            else
            {
                mR.Update();
                mEMA1.Update();
                mEMA2.Update();
                mEMA3.Update();
            }

            // Restarts at the DataIndex of the last stored point, so that bar and any newer ones
            // are computed again; with no stored points it starts at index 0.
            ComputeStudy(mData.GetLastItem() as SZOValue);
        }

        protected override void OnRecomputeStudy()
        {
            // The chain is R over CLOSE, then EMA1 over R's primary field, EMA2 over EMA1, and
            // EMA3 over EMA2, all with the same period count.
            mR = new Computations.R(BarDataProvider, BarDataSeries.DataDef["CLOSE"]);
            mEMA1 = new Computations.MovingAverage(mR.Data, R.DataDef.PrimaryField, MAType.EMA, mPeriods);
            mEMA2 = new Computations.MovingAverage(mEMA1, mEMA1.DataDefinition.PrimaryField, MAType.EMA, mPeriods);
            mEMA3 = new Computations.MovingAverage(mEMA2, mEMA2.DataDefinition.PrimaryField, MAType.EMA, mPeriods);

            // Recomputed upstream first, so each EMA sees its complete input.
            mR.ReCompute();
            mEMA1.ReCompute();
            mEMA2.ReCompute();
            mEMA3.ReCompute();

            // A null start point makes ComputeStudy walk mEMA3 from index 0.
            ComputeStudy(null);
        }

        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        protected override void OnResetStudy()
        {
            // Reset can arrive before any computation has built the chain, hence the guard; mData
            // is cleared either way.
            if (mR != null)
            {
                mR.Reset();
                mEMA1.Reset();
                mEMA2.Reset();
                mEMA3.Reset();
                mR = null;
                mEMA1 = null;
                mEMA2 = null;
                mEMA3 = null;
            }

            mData.Clear();
        }


        #endregion

        #region Calculations
        /// <summary>
        /// Compute the SZO
        /// </summary>
        /// <param name="startpt"></param>
        private void ComputeStudy(SZOValue startpt)
        {
            int startidx = 0;
            if (startpt != null) startidx = startpt.DataIndex;

            // BeginUpdate and EndUpdate bracket the batch of additions, and EndUpdate sits in
            // finally so it runs even when the computation throws and is traced.
            mData.BeginUpdate();
            try
            {
                // Walks EMA3 by position but looks up EMA1 and EMA2 by the same bar time, so the
                // three stages line up on time even if their lengths differ. A bar missing from
                // any stage produces no point.
                for (int i = startidx; i < mEMA3.Data.Count; ++i)
                {
                    IDataPointValue datum = mEMA3.Data[i] as IDataPointValue;
                    IDataPointValue seconddatum = mEMA2.Data[datum.Time] as IDataPointValue;
                    IDataPointValue firstdatum = mEMA1.Data[datum.Time] as IDataPointValue;

                    if ((firstdatum != null) && (seconddatum != null) && (datum != null))
                    {
                        // Example with EMA1 = 2, EMA2 = 1.5, EMA3 = 1 and Periods 14: 6 − 4.5 + 1
                        // = 2.5, and 100 × 2.5 / 14 ≈ 17.86.
                        double firstterm = 3.0 * firstdatum.Value;
                        double secondterm = 3.0 * seconddatum.Value;
                        double thirdterm = datum.Value;
                        double xterm = firstterm - secondterm + thirdterm;
                        double szo = 100.0 * (xterm / (double)mPeriods);

                        mData.AddDataPoint(new SZOValue(datum.Time, szo, i));
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("SentimentZoneOscillator.ComputeStudy(), Computation failed. {0}", ex);
            }
            finally
            {
                mData.EndUpdate();
            }
        }
        #endregion

        #region IConfigurable Members

        public string ObjectName { get { return StudyName; } }
        public string ObjectId { get { return Id; } }
        public string Category { get { return Panel.Category; } }
        public IConfigCategory ConfigCategory { get { return Panel.ConfigCategory; } }

        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        public bool IsEnabled(string propertyname)
        {
            // The oscillator-value option can be edited only while the summary itself is shown;
            // all other properties use the base rules.
            if (propertyname == "DisplayOscSummary")
                return this.DisplaySummary; // only enabled when summary is enabled

            return IsPropertyEnabled(propertyname);
        }
        #endregion IConfigurable Members

        #region Rendering

        public DataSeries DataSeries { get { return mData; } }

        private void DrawChartPlot(PaintArgs p)
        {
            // A buffered repaint redraws everything, so previous hit-test entries are cleared
            // first.
            if (p.IsBuffered)
                ClearHitCache();

            // Nothing is drawn when there is no plot range.
            if (p.PlotRange.IsEmpty)
                return;

            // The outer save and restore undo every graphics change made here. The inner save
            // around the zero line confines its HighSpeed smoothing to that line, so the
            // oscillator line is drawn with the outer settings.
            var gs = p.Graphics.Save();
            try
            {
                // Both pens are registered with the collection and disposed when the using block
                // ends, which is after DrawLinePlot has finished with smapen.
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    // oscillator line
                    Pen smapen = new Pen(mLineColor, mLineThickness);
                    smapen.EndCap = System.Drawing.Drawing2D.LineCap.Round;
                    disposables.Add(smapen);

                    var gs2 = p.Graphics.Save();
                    try
                    {
                        p.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighSpeed;

                        // drw line at 0 point
                        Pen zeropen = new Pen(Color.Black);
                        zeropen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash;
                        disposables.Add(zeropen);

                        // The pixel row for value 0 is rounded to a whole pixel before the dashed
                        // line is drawn across the full plot width.
                        float ypos = (int)Math.Round(p.ValueScale.ValuePosition(0.00), 0);
                        p.Graphics.DrawLine(zeropen, p.PlotRect.Left, ypos, p.PlotRect.Right, ypos);
                    }
                    catch (Exception ex) // trap any drawing exceptions, report
                    {
                        Tracing.ErrorTrace("SentimentZoneOscillatorStudy.DrawChartPlot(), Exception during rendering: {0}", ex.ToString());
                    }
                    finally
                    {
                        p.Graphics.Restore(gs2);
                    }

                    // The line is read from the "SZO" field of the shared data definition, which
                    // maps each point to its SZO value.
                    if (this.mData != null)
                        this.DrawLinePlot(p, smapen, this.mData, DataDef["SZO"]);
                }
            }
            catch (Exception ex)// trap any drawing exceptions, report
            {
                Tracing.ErrorTrace("SentimentZoneOscillatorStudy.DrawChartPlot(), Exception during rendering: {0}", ex.ToString());
            }
            finally
            {
                p.Graphics.Restore(gs);
            }
        }
        #endregion

        #region Metadata
        
        // Data definitions.
        static readonly DataDefinition DataDef;

        /// <summary>
        /// Runs once for the type, so every instance shares one definition with a single double
        /// field "SZO" read from SZOValue.SZO and formatted with four decimals.
        /// </summary>
        static SentimentZoneOscillatorStudy()
        {
            DataDef = new DataDefinition("SZO", typeof(SZOValue));
            DataDef.AddDataField(new DataField<SZOValue, double>("SZO", (v) => v.SZO, true, "{0:N4}", false, true));
        }

        /// <summary>
        /// DataSourceUpdated event raised when our DataSeries is updated with new points or the entire contents are cleared.
        /// </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        /// <summary>
        /// Data Source metadata.
        /// </summary>
        public DataDefinition DataDefinition
        {
            // Returns the static definition, so every instance reports the same metadata.
            get { return DataDef; }
        }
        
        /// <summary>
        /// Provides the data for the SZO instance.
        /// </summary>
        public IDataSource Data
        {
            // Exposes the same series that is drawn and summarized, so consumers see every point
            // ComputeStudy adds.
            get { return mData; }
        }

        #endregion
    }
}
