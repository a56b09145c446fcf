namespace DALLEDEX.T4Chart.Studies
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using System.Xml;
    using DALLEDEX.T4Chart.ChartData;
    using DALLEDEX.T4Chart.Configuration;
    using DALLEDEX.T4Chart.DataProvider;
    using DALLEDEX.T4Chart.DataProvider.Specialized;
    using DALLEDEX.T4Chart.MarketData;
    using DALLEDEX.T4Chart.Scales;
    using DALLEDEX.T4Chart.Studies.Computations;
    using DALLEDEX.T4Grid;
    using DALLEDEX.T4Grid.Configuration;
    using DALLEDEX.T4Grid.Types;

    /// <summary>
    /// The VWAP study plots the Volume Weighted Average Price over the trade date. 
    /// </summary>
    [Study("VWAP", "Volume Weighted Average Price (VWAP)", StudyType.Overlay, StudyCategory.Overlay, Description = "Plot of the VWAP over the trade date.", Enabled = true)]
    [Configurable("VWAP", "Displays an overlay of VWAP.", UserDefaults = true)]
    internal class VWAPStudy : Study, IConfigurable2, IConfigurable, DALLEDEX.T4Chart.DataProvider.IDataProvider
    {
        #region Private Fields

        private MAPriceType mPriceType = MAPriceType.Typical;
        private double mBandDeviations = 2.0;
        private Color mLineColor = Color.Blue;
        private Color mBandLineColor = Color.Green;
        private int mLineThickness = 1;

        private BarVWAP mVWAP = null;
        private DataSeries mData = new DataSeries();

        #endregion Private Fields

        #region Construction

        /// <summary>  Constructor for the VWAP study.  </summary>
        public VWAPStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
			: base(chart, interval, market, restoreID, "VWAP")
		{
            // Updates to the internal series are forwarded as this study's own DataSourceUpdated
            // event, with this study as the sender.
            mData.DataSourceUpdated += (object sender, DataSeriesUpdatedEventArgs e) => OnDataSourceUpdated(e);
        }

        #endregion Construction


        #region IDataProvider Members

        /// <summary>  Occurs when the data in the source has been updated.  </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        /// <summary>  Describes the data returned from this study.  </summary>
        public DataDefinition DataDefinition
        {
            get { return BarVWAP.DataDef; }
        }

        /// <summary>  The data source.  </summary>
        public IDataSource Data
        {
            get { return mData; }
        }

        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    // A failing subscriber is logged rather than allowed to break the computation
                    // that raised the update.
                    DataSourceUpdated(this, e);
                }
                catch (Exception exc)
                {
                    Tracing.ErrorTrace("VWAPStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", exc);
                }
            }
        }

        #endregion IDataProvider Members


        #region Public Properties

        #region IConfigurable

        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
        [RequiresRole(UserRole.Standard)]
        public BarInterval BarSize
        {
            get { return BarInterval; }
            set { BarInterval = value; }
        }

        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("VWAP")]
        [DefaultOverridable(false)]
        public string Label
        {
            get { return CustomLabel; }
            set
            {
                // An empty label falls back to "VWAP" so the study name, summary and config
                // category are never blank; null is not replaced.
                if (value == string.Empty)
                {
                    value = "VWAP";
                }
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("Price Type", "The price to use in computing the average [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].")]
        [DefaultValue(MAPriceType.Typical)]
        public MAPriceType PriceType
        {
            get { return mPriceType; }
            set
            {
                // Compare before assigning; setting the same price type again must not throw away
                // and rebuild the whole computation.
                bool restart = mPriceType != value;
                mPriceType = value;

                if (restart)
                {
                    // Signal computation to be redone.
                    mVWAP = null;

                    RecomputeStudy();
                }
            }
        }

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display VWAP Value", "Display the VWAP summary value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayVWAPSummary { get; set; } = true;

        [PropertyConfig("Std Deviations", "The number of standard deviations to chart above and below the VWAP.", MinValue = 0, MaxValue = 20, ValueIncrement = 0.25, DisplayDecimals = 2)]
        [DefaultValue(2.0)]
        public double StdDeviations
        {
            get { return mBandDeviations; }
            set
            {
                // No check is made against the 0 to 20 range here; any value at or below zero
                // simply turns the bands off when painting.
                mBandDeviations = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("VWAPLine Color", "The color to draw the VWAP line.")]
        [DefaultValue(typeof(Color), "Blue")]
        public Color LineColor
        {
            get { return mLineColor; }
            // Colour and thickness changes raise no config change; they take effect on the next
            // paint because DrawChartPlot reads the fields each time.
            set { mLineColor = value; }
        }

        [PropertyConfig("Band Line Color", "The color to draw the band lines.")]
        [DefaultValue(typeof(Color), "Green")]
        public Color BandLineColor
        {
            get { return mBandLineColor; }
            set { mBandLineColor = value; }         
        }
        
        /// <summary>
        /// The range is given as doubles while the property is int; the value feeds the Pen width
        /// directly, so 0 gives the thinnest line GDI+ draws.
        /// </summary>
        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0.0, MaxValue = 7.0)]
        [DefaultValue(1)]
        public int LineThickness
        {
            get { return mLineThickness; }
            set { mLineThickness = value; }
        }

        #endregion IConfigurable

        #region IStudy

        /// <summary> Returns a concrete unique string identifier for the underlying study. </summary>
        public override string Id
        {
            get { return UniqueId.ToString(); }
        }

        /// <summary> Returns the studies name. </summary>
        public override string StudyName
        {
            get { return string.Format("{0}", Label); }
        }

        #endregion

        #endregion Public Properties


        #region Implemented Members

        /// <summary> Returns the data summary label. </summary>
        /// <param name="time"> The time to use for the summary, or DateTime.MaxValue for the latest value. </param>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
            {
                return Summary.Empty;
            }

            // An empty series or a hidden value still shows the icon and label, so the study stays
            // listed in the summary without a number.
            if (mData.Count == 0 || !DisplayVWAPSummary)
            {
                return new Summary(SummaryIcon.Line, StudyName, LineColor);
            }

            BarVWAP.VWAPValue valueItem = null;
            if (time != DateTime.MaxValue)
            {
                // For a specific time the nearest stored item is shown, not an exact match, so a
                // hover between bars still yields a value; mVWAP is assumed non-null here because
                // mData is filled only through a BarVWAP.
                valueItem = mVWAP.Data.GetNearestItem(time) as BarVWAP.VWAPValue;
            }
            else
            {
                valueItem = mVWAP.Data.GetLastItem() as BarVWAP.VWAPValue;
            }

            string value = Market.PriceToDisplay(valueItem.VWAP);
            return new Summary(SummaryIcon.Line, $"{StudyName}  {value}", LineColor);
        }

        /// <summary> Returns the default position for this study in the window. </summary>
        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Overlay; }
        }

        /// <summary> Creates a value scale to use for this study, if the study returns true for HasValueScale. </summary>
        public override IValueScale CreateValueScale()
        {
            // This study is always an overlay and draws on the price scale, so it never builds its
            // own value scale.
            throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
        }

        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            // An empty range means the study adds nothing to the chart's autoscale and the price
            // bars alone set the vertical range.
            return Range<double>.Empty;
        }

        /// <summary> Returns the underlying time range of the dataseries. </summary>
        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        /// <summary> Returns the number of additional intervals before and after the data that are required to be "preloaded" for the study to prepare itself. </summary>
        public override int PreceedingIntervals
        {
            // VWAP is accumulated over the trade date from the shown bars, so no extra bars are
            // asked for before or after.
            get { return 0; }
        }

        /// <summary> Called to update the study. </summary>
        protected override void OnUpdateStudy()
        {
            if (mVWAP == null)
            {
                var BarData = BarDataProvider;
                // mData is passed in as the output series, so results land in the same DataSeries
                // that IDataProvider consumers watch and its update event still reaches them.
                mVWAP = new BarVWAP(BarData, mPriceType, mData);
                mVWAP.ReCompute();
            }
            else
            {
                // Later updates only extend the existing computation rather than starting over.
                mVWAP.Update();
            }
        }

        /// <summary> Called to completely recompute a study (Eg. After configuration options have changed). </summary>
        protected override void OnRecomputeStudy()
        {
            var BarData = BarDataProvider;
            // A new BarVWAP is always built here, so a changed price type or bar provider takes
            // effect; results go into the same mData instance.
            mVWAP = new BarVWAP(BarData, mPriceType, mData);
            mVWAP.ReCompute();
        }

        /// <summary> Paint the study on to the graphics surface. </summary>
        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        /// <summary> Called to reset all cached elements for this study (Eg. on a chart data scroll) </summary>
        protected override void OnResetStudy()
        {
            // The cached series is cleared and mVWAP dropped, so the next update rebuilds it with
            // ReCompute rather than calling Update.
            mData.Clear();
            mVWAP = null;
        }

        #endregion Implemented Members


        #region Dll Members
        
        #region IConfigurable 

        /// <summary> Returns the friendly object name. </summary>
        public string ObjectName
        {
            get { return StudyName; }
        }

        /// <summary> Returns the ID for the object. </summary>
        public string ObjectId
        {
            get { return Id; }
        }

        /// <summary> Returns the category for the object. </summary>
        public string Category
        {
            get { return Panel.Category; }
        }

        /// <summary> Returns the configuration category. </summary>
        public IConfigCategory ConfigCategory
        {
            get { return new SimpleConfigCategory(UniqueId, StudyName); }
        }

        /// <summary> Allows the object to filter a property from the list. </summary>
        public bool FilterProperty(string propertyname)
        {
            bool filtered = IsPropertyFiltered(propertyname);
            return filtered;
        }

        /// <summary> Allows the object to disable a property from the live group. </summary>
        public bool IsEnabled(string propertyname)
        {
            // The per-value summary option only makes sense while summaries are shown at all, so
            // it is greyed out when DisplaySummary is off.
            if (propertyname == "DisplayVWAPSummary")
            {
                return DisplaySummary;
            }
            else
            {
                var enabled = IsPropertyEnabled(propertyname);
                return enabled;
            }
        }

        #endregion IConfigurable 
        
        #endregion Dll Members



        #region Implementation


        private void DrawChartPlot(PaintArgs p)
        {
            // Hit areas are rebuilt only on a buffered paint; an unbuffered repaint keeps the
            // existing ones.
            if (p.IsBuffered)
            {
                ClearHitCache();
            }

            // Only draw something if we have something to draw if not exit quick.
            if (!p.PlotRange.IsEmpty && mVWAP != null && mVWAP.Data.Count != 0)
            {
                // Graphics state is saved and restored in finally so clipping or transforms
                // changed while drawing never leak to later studies, even after an exception.
                GraphicsState gState = p.Graphics.Save();
                try
                {
                    // Both pens are added to the collection so they are disposed when the block
                    // ends, including on an exception.
                    using (DisposableCollection disposables = new DisposableCollection())
                    {
                        Pen dataPen = new Pen(mLineColor, mLineThickness);
                        dataPen.EndCap = LineCap.Round;
                        disposables.Add(dataPen);

                        Pen ipData = new Pen(mBandLineColor, mLineThickness);
                        ipData.EndCap = LineCap.Round;
                        disposables.Add(ipData);

                        // Draw Main VWAP First
                        this.DrawStepPlot(p, dataPen, mVWAP.Data, mVWAP.DataDefinition["VWAP"], DateTime.MinValue);

                        // Then the determined bands (if applicable)
                        if (mBandDeviations > 0)
                        {
                            // Bands are derived from VWAP and STDDEV times mBandDeviations; with
                            // 2.0, a VWAP of 100 and a deviation of 0.5 give a top of 101 and a
                            // bottom of 99.
                            var bandData = new BandDataSourceWrapper(mVWAP.Data, mVWAP.DataDefinition["VWAP"], mVWAP.DataDefinition["STDDEV"], mBandDeviations, true);
                            // Bands are drawn after the main line, so the band pen paints over the
                            // VWAP line where they overlap.
                            this.DrawStepPlot(p, ipData, bandData, bandData.DataDefinition["TOP"], DateTime.MinValue);
                            this.DrawStepPlot(p, ipData, bandData, bandData.DataDefinition["BOT"], DateTime.MinValue);
                        }
                    }
                }
                catch (Exception e)
                {
                    // Rendering errors are logged and swallowed so one study cannot stop the rest
                    // of the chart from painting.
                    Tracing.ErrorTrace("VWAPStudy.DrawChartPlot(), Exception during rendering: {0}", e.ToString());
                }
                finally
                {
                    p.Graphics.Restore(gState);
                }
            }
        }

        #endregion Implementation
    }
}
