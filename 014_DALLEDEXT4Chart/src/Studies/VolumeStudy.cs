namespace DALLEDEX.T4Chart.Studies
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using DALLEDEX.T4Chart.ChartData;
    using DALLEDEX.T4Chart.Configuration;
    using DALLEDEX.T4Chart.DataProvider;
    using DALLEDEX.T4Chart.MarketData;
    using DALLEDEX.T4Chart.Scales;
    using DALLEDEX.T4Chart.Util;
    using DALLEDEX.T4Grid.Configuration;
    using DALLEDEX.T4Grid.Types;

    /// <summary>
    /// Study that shows traded volume using a bar chart.
    /// </summary>
    [Study("VOL", "Volume", StudyType.Indicator, StudyCategory.PriceAndVolume,
        Description = "Shows a bar chart representation of volume traded during each period.",
        Enabled = true)]
    [Configurable("Volume Study", "Displays traded volume per bar interval.", UserDefaults = true)]
    [SupportsPiggyback("PiggybackMA")]
    internal class VolumeStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        #region Data and Initialization:

        private static readonly DataDefinition DataDef;

        // Backing variables for configurable item properties.
        private Color mRisingColor = Color.Black;
        private Color mFallingColor = Color.Red;

        /// <summary>
        /// Gets or sets a value indicating whether or not to display the summary
        /// information for this study.
        /// </summary>
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.",
            CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        /// <summary>
        /// Gets or sets a value indicating whether or not to show the current Volume of the
        /// summary information for this study.
        /// </summary>
        [PropertyConfig("Display Volume Value", "Display the volume value.",
            CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayVolSummary { get; set; } = true;

        /// <summary>
        /// Initializes the data definition provided by this study.
        /// </summary>
        static VolumeStudy()
        {
            // The definition is static, so every VolumeStudy instance exposes the same definition,
            // with a single integer VOLUME field formatted with thousands separators.
            DataDef = new DataDefinition("BarDataSeries", typeof(IBarDataPoint));
            DataDef.AddDataField("VOLUME", "Volume", typeof(int), true, "{0:N0}", false, false);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="VolumeStudy"/> class.
        /// </summary>
        /// <param name="chart">Chart this study is rendered in.</param>
        /// <param name="interval">Bar interval.</param>
        /// <param name="market">The market that this study is rendered from.</param>
        /// <param name="restoreID">RestoreID assigned to this study.</param>
        public VolumeStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, string.Empty)
        {
            // Changes to the underlying bar data are passed on to consumers of this study's
            // IDataProvider interface.
            this.UnderlyingDataUpdated += (sender, e) => this.OnDataSourceUpdated(e);
        }

        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            // With no subscribers the event is null, so raising it is skipped.
            if (this.DataSourceUpdated != null)
            {
                try
                {
                    // Any exception from a subscriber is caught and traced so it does not
                    // propagate back into the code that reported the data update.
                    this.DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("VolumeStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        #endregion

        #region Configurable item properties:

        /// <summary>
        /// Gets or sets the size of the price bar to use for calculating volume. This property is used to
        /// provide a more coherent description of the configuration property settings.
        /// </summary>
        [RequiresRole(UserRole.Standard),
        PropertyConfig("Bar Interval", "Bar size for this study.", 0, Restorable = false),
        DefaultOverridable(false)]
        public BarInterval BarSize
        { 
            // BarSize exposes the inherited bar interval under a configurable name; setting it
            // changes the interval of the study itself.
            get { return this.BarInterval; }
            set { this.BarInterval = value; }
        }

        /// <summary>
        /// Gets or sets the user defined custom label for the study.
        /// </summary>
        [PropertyConfig("Custom Label", "Custom label for this study.", 0)]
        [DefaultValue("")]
        [DefaultOverridable(false)]
        public string Label { get { return this.StudyName; } set { this.CustomLabel = value; } }

        /// <summary>
        /// Gets or sets the color to draw the volume bar when the opening price is smaller than or equal to the
        /// closing price.
        /// </summary>
        [PropertyConfig("Rising Color", "The color to draw the volume bar when the opening price is smaller than or equal to the closing price.", 1)]
        [DefaultValue(typeof(Color), "Black")]
        public Color RisingColor
        {
          get
          {
            return mRisingColor;
          }
          set
          {
            mRisingColor = value;
          }
        }

        /// <summary>
        /// Gets or sets the color to draw the volume bar when the opening price is larger than the
        /// closing price.
        /// </summary>
        [PropertyConfig("Falling Color", "The color to draw the volume bar when the opening price is larger than the closing price.", 2)]
        [DefaultValue(typeof(Color), "Red")]
        public Color FallingColor
        {
            get
            {
                return mFallingColor;
            }
            set
            {
                mFallingColor = value;
            }
        }
        #endregion

        #region Overriden Properties:

        /// <summary>
        /// Gets the unique ID of this study.
        /// </summary>
        public override string Id { get { return this.UniqueId.ToString(); } }

        /// <summary>
        /// Gets the name of this study.
        /// </summary>
        public override string StudyName
        {
            get
            {
                // An empty custom label falls back to the default name "Volume".
                if (this.CustomLabel == string.Empty) return "Volume";
                return this.CustomLabel;
            }
        }

        /// <summary>
        /// Gets a summary for a specific time.
        /// </summary>
        /// <param name="time">Point-in-time to get the summary for. Pass in <see cref="DateTime.MaxValue"/> to get
        /// the latest (current) summary.</param>
        /// <returns>A summary value for the specific point-in-time.</returns>
        protected override Summary GetSummary(DateTime time)
        {
            // When summaries are turned off, nothing is shown, not even the study name.
            if (!DisplaySummary) return Summary.Empty;

            // With no bars, or with the value display off, only the name is shown. Returning here
            // also keeps the latest-bar lookup below from indexing Count - 1 on an empty series.
            if (this.BarData.IsEmpty || !this.DisplayVolSummary) return new Summary(SummaryIcon.Bar, this.StudyName);

            IBarDataPoint bar = null;
            // DateTime.MaxValue is the signal for the latest bar; any other time uses the nearest
            // bar instead.
            if (time != DateTime.MaxValue)
            {
                bar = this.BarData.GetNearestBar(time);
            }
            else
            {
                bar = this.BarData[this.BarData.Count - 1];
            }
            // Volume is shown with thousands separators; for example, 1234567 is shown as
            // "1,234,567".
            return new Summary(SummaryIcon.Bar, string.Format("{0} {1:N0}", this.StudyName, bar.Volume));
        }


        /// <summary>
        /// Gets the default position of this study in the chart. This serves as a suggestion.
        /// Studies can choose to use different defaults.
        /// </summary>
        public override StudyPosition DefaultPosition { get { return StudyPosition.Separate; } }

        /// <summary>
        /// Creates a <see cref="DALLEDEX.T4Chart.Scales.ValueScale"/> optimized for <see cref="VolumeStudy"/>.
        /// </summary>
        /// <returns>A <see cref="DALLEDEX.T4Chart.Scales.ValueScale"/> optimized for <see cref="VolumeStudy"/>.</returns>
        public override IValueScale CreateValueScale()
        {
            ValueScaleOptions options = new ValueScaleOptions();

            ValueScale valueScale = new ValueScale(this.Panel, options);
            // The optimal and logarithmic scale options are added to whatever features the scale
            // already enables.
            valueScale.OptionalFeatures |= ScaleOptitionalFeatures.EnableOptimalScaleOption |
                ScaleOptitionalFeatures.EnableLogScaleOption;
            return valueScale;
        }


        /// <summary>
        /// Gets the range of values of this study within a particular range of time.
        /// This method is used by the AutoScale functionality to determine the optimal
        /// display range of this study.
        /// </summary>
        /// <param name="range">A range of time to determine the range of values for.</param>
        /// <returns>A range of values for the specific range of time.</returns>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            // The scale always starts at 0, so bars grow from the zero line rather than from the
            // smallest visible volume.
            return new Range<double>(0, this.BarData.GetMaxVolume(range));
        }

        /// <summary>
        /// Retrieves the time range between the minimum and maximum times of data series
        /// coming from this study.
        /// </summary>
        /// <returns>The entire time range of data series associated with this study.</returns>
        public override TimeRange GetTimeRange()
        {
            // The time range comes straight from the bar series, since this study has no computed
            // series of its own.
            return this.BarData.SeriesTimeRange;
        }

        /// <summary>
        /// Gets the number of intervals before the displayed
        /// <see cref="DALLEDEX.T4Chart.DataStructures.PointInTimeRange"/>
        /// needed for displaying this study.
        /// </summary>
        public override int PreceedingIntervals { get { return 0; } }

        #endregion
        #region Overriden methods:

        /// <summary>
        /// Handles updating the study.
        /// </summary>
        protected override void OnUpdateStudy()
        {
        }

        /// <summary>
        /// Handles re-computing the study.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
        }

        /// <summary>
        /// Renders the study onto the given <see cref="DALLEDEX.T4Chart.DataStructures.PaintArgs"/>.
        /// </summary>
        /// <param name="p">Rendering data.</param>
        public override void Paint(PaintArgs p)
        {
            // All drawing, including the split between the buffered and unbuffered passes, is
            // handled in DrawChartPlot.
            this.DrawChartPlot(p);
        }

        /// <summary>
        /// Reset any study-specific variables to start recomputing from scratch.
        /// </summary>
        protected override void OnResetStudy()
        {
        }

        #endregion

        #region IDataProvider Members

        /// <summary>
        /// Occurs when an underlying data source is updated or otherwise changed.
        /// </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        /// <summary>
        /// Gets the definition of the data this provider provides.
        /// </summary>
        public DataDefinition DataDefinition { get { return DataDef; } }

        /// <summary>
        /// Gets the underlying data object.
        /// </summary>
        public IDataSource Data { get { return this.BarData; } }

        #endregion

        #region IConfigurableItem Members

        /// <summary>
        /// Gets the display name of this item.
        /// </summary>
        public string ObjectName { get { return this.StudyName; } }

        /// <summary>
        /// Gets the ID of this item.
        /// </summary>
        public string ObjectId { get { return this.Id; } }

        /// <summary>
        /// Gets the row category in the property grid for this item.
        /// </summary>
        public string Category { get { return this.Panel.Category; } }

        /// <summary>
        /// Gets the object that represents the category of properties when rendered on the property grid.
        /// </summary>
        public IConfigCategory ConfigCategory { get { return this.Panel.ConfigCategory; } }

        /// <summary>
        /// Gets a value indicating whether a specified property should be filtered or not from user-configuration.
        /// </summary>
        /// <param name="propertyname">Name of the property.</param>
        /// <returns>True if the property should be filtered, false otherwise.</returns>
        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        /// <summary>
        /// Gets a boolean value indicating if a specifed property is enabled for user configuration.
        /// </summary>
        /// <param name="propertyname">Name of the property to check for.</param>
        /// <returns>True if property is enabled, false if property is disabled.</returns>
        public bool IsEnabled(string propertyname)
        {
            // The volume value option can only be edited while summaries are shown, because
            // GetSummary ignores it when DisplaySummary is false.
            if (propertyname == "DisplayVolSummary")
            {
                return this.DisplaySummary;
            }
            return IsPropertyEnabled(propertyname);

        }
        #endregion
        #region Private methods:

        /// <summary>
        /// Draws all visible volume bars.
        /// </summary>
        /// <param name="p">Paint arguments.</param>
        private void DrawChartPlot(PaintArgs p)
        {
            // Hit data is rebuilt only on the buffered pass, since that pass covers all the cached
            // bars. The unbuffered pass adds the last bar to whatever the buffered pass cached.
            if (p.IsBuffered)
            {
                this.ClearHitCache();
            }

            // This returns before the graphics state is saved, so nothing needs restoring on this
            // path.
            if (p.PlotRange.IsEmpty || this.BarData.Count == 0)
            {
                return;
            }

            // The state is restored in the finally block, so a failed render never leaves clipping
            // or transforms changed for the next study drawn on the same Graphics.
            GraphicsState savedState = p.Graphics.Save();
            try
            {
                // All pens and brushes are added to this collection, so they are disposed when the
                // block ends, including when drawing throws.
                using (DisposableCollection dc = new DisposableCollection())
                {
                    Pen defaultPen = new Pen(Color.Black);
                    dc.Add(defaultPen);
                    Pen fallingPen = new Pen(mFallingColor);
                    dc.Add(fallingPen);
                    Pen risingPen = new Pen(mRisingColor);
                    dc.Add(risingPen);
                    Brush fallingBrush = new SolidBrush(mFallingColor);
                    dc.Add(fallingBrush);
                    Brush risingBrush = new SolidBrush(mRisingColor);
                    dc.Add(risingBrush);

                    // Retrieve the bar width and calculate the bar position
                    // adjustment.
                    float barWidth = BarStudy.GetBarWidth(p.TimeScale.IntervalSize, true);
                    // Adjustment to move the bar to the correct center position.
                    float barAdjust = barWidth / 2.0f;

                    IBarDataPoint lastBar = this.BarData.GetLastBar();

                    // For each time and volume bar, draw the corresponding rectangle.
                    if (p.IsBuffered)
                    {
                        // The buffered pass draws every visible bar except the last one, and the
                        // unbuffered pass draws only the last bar. Every bar is therefore painted
                        // exactly once, and the bar that is still changing can be redrawn on its
                        // own without repainting the cached bars.
                        foreach (IBarDataPoint bar in this.BarData.PointsBetween(p.PlotRange))
                        {
                            // break before we draw the last bar
                            if (bar == lastBar) break;

                            // The outline pen is always the black default pen, whichever colour
                            // fills the bar.
                            Pen barPen = defaultPen;
                            int risingOrFalling = this.GetRisingOrFallingColor(Chart.GetBarStudy(StudyMarket.Primary).BarInterval.ChartType, Chart.GetBarStudy(StudyMarket.Primary).ColorBasis, bar);
                            // A negative result selects the falling colour; zero or positive
                            // selects the rising colour.
                            Brush barBrush = risingOrFalling < 0 ? fallingBrush : risingBrush;

                            // Convert time and volume into X and Y positions on the plot.
                            float barX = p.TimeScale.GetTimePosition(bar.Time);
                            float barLeft = barX - barAdjust;
                            float barRight = barLeft + barWidth;
                            float barY = p.ValueScale.ValuePosition(bar.Volume);
                            // The zero-volume position is the base of every bar. For example, with
                            // barY = 40 and barBottom = 100 the rectangle is 60 pixels high.
                            float barBottom = p.ValueScale.ValuePosition(0);

                            RectangleF box = new RectangleF(barLeft, barY, barWidth, barBottom - barY);
                            RegisterObjectRegion(new RectFRegion(box));

                            // If the width allows, create a rectangle and draw a histogram-like volume bar.
                            if (barWidth >= 1)
                            {
                                p.Graphics.FillRectangle(barBrush, barLeft, barY, barWidth, barBottom - barY);
                                // The outline is added only when the bar is at least 2 pixels
                                // wide. Edges are rounded to whole pixels so the lines land on
                                // pixel boundaries; for example, a left edge of 12.4 is drawn at
                                // 12.
                                if (barWidth >= 2)
                                {
                                    int left = (int)Math.Round(barLeft, 0);
                                    int right = (int)Math.Round(barRight, 0);
                                    int top = (int)Math.Round(barY, 0);
                                    int bottom = (int)Math.Round(barBottom, 0);
                                    p.Graphics.DrawLine(barPen, left, top, left, bottom);
                                    p.Graphics.DrawLine(barPen, right, top, right, bottom);
                                    p.Graphics.DrawLine(barPen, left, top, right, top);
                                }
                            }
                            else
                            {
                                // Otherwise just draw a vertical volume bar (like for a tick chart).
                                Pen pen = bar.Open > bar.Close ? fallingPen : risingPen;
                                p.Graphics.DrawLine(pen, barLeft, barY, barLeft, barBottom);
                            }
                        }
                    }
                    else
                    {
                        // Only the last bar is drawn here, and only when its time falls inside the
                        // visible plot range.
                        if (p.PlotRange.Contains(lastBar.Time))
                        {
                            Pen barPen = defaultPen;
                            int risingOrFalling = this.GetRisingOrFallingColor(Chart.GetBarStudy(StudyMarket.Primary).BarInterval.ChartType, Chart.GetBarStudy(StudyMarket.Primary).ColorBasis, lastBar);
                            Brush barBrush = risingOrFalling < 0 ? fallingBrush : risingBrush;

                            // Convert time and volume into X and Y positions on the plot.
                            float barX = p.TimeScale.GetTimePosition(lastBar.Time);
                            float barLeft = barX - barAdjust;
                            float barRight = barLeft + barWidth;
                            float barY = p.ValueScale.ValuePosition(lastBar.Volume);
                            float barBottom = p.ValueScale.ValuePosition(0);

                            RectangleF box = new RectangleF(barLeft, barY, barWidth, barBottom - barY);
                            RegisterObjectRegion(new RectFRegion(box));

                            // If the width allows, create a rectangle and draw a histogram-like volume bar.
                            if (barWidth >= 1)
                            {
                                p.Graphics.FillRectangle(barBrush, barLeft, barY, barWidth, barBottom - barY);
                                if (barWidth >= 2)
                                {
                                    int left = (int)Math.Round(barLeft, 0);
                                    int right = (int)Math.Round(barRight, 0);
                                    int top = (int)Math.Round(barY, 0);
                                    int bottom = (int)Math.Round(barBottom, 0);
                                    p.Graphics.DrawLine(barPen, left, top, left, bottom);
                                    p.Graphics.DrawLine(barPen, right, top, right, bottom);
                                    p.Graphics.DrawLine(barPen, left, top, right, top);
                                }
                            }
                            else
                            {
                                // Otherwise just draw a vertical volume bar (like for a tick chart).
                                Pen pen = lastBar.Open > lastBar.Close ? fallingPen : risingPen;
                                p.Graphics.DrawLine(pen, barLeft, barY, barLeft, barBottom);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // A render failure is traced and not rethrown, so one failing study does not stop
                // the rest of the chart from painting.
                Tracing.ErrorTrace("VolumeStudy.DrawChartPlot(), Render failed. {0}", ex);
            }
            finally
            {
                p.Graphics.Restore(savedState);
            }
        }

        #endregion

    }
}
