using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Drawing.Drawing2D;

namespace DALLEDEX.T4Chart.Studies
{
    using Configuration = DALLEDEX.T4Grid.Configuration;
    using Format = DALLEDEX.T4Chart.Format;
    using MarketData = DALLEDEX.T4Chart.MarketData;
    using ChartData = DALLEDEX.T4Chart.ChartData;
    using DataProvider = DALLEDEX.T4Chart.DataProvider;
    using Scales = DALLEDEX.T4Chart.Scales;
    using Types = DALLEDEX.T4Grid.Types;

    [DALLEDEX.T4Chart.Configuration.RequiresRole(UserRole.Basic)]
    [Configuration.Configurable("Net Change", "Displays net change per bar interval.", UserDefaults = true)]
    [Study("%NetChg", "Net Change", StudyType.Indicator, StudyCategory.PriceAndVolume, Description = "Displays net change per bar interval.", Enabled = true)]
    class PercentNetChangeStudy : Study, Configuration.IConfigurable2, Configuration.IConfigurable, DataProvider.IDataProvider
    {
        public enum NetChangeDisplay
        {
            [Description("Net Change")]
            NetChange,
            [Description("% Net Change")]
            PercentNetChange
        }

        #region Data

        public class NetChgValue : ChartData.IDataPointValue, DataProvider.IDataSourceValue
        {
            private readonly DateTime mTime;
            public readonly double NetChg;
            public readonly double NetChgPct;
            /// <summary>
            /// The index of the bar in BarData that this point came from. OnUpdateStudy uses it to
            /// resume computing from that bar.
            /// </summary>
            public readonly int DataIndex;

            public NetChgValue(DateTime time, double netchg, double netchgpct, int idx)
            {
                mTime = time;
                NetChg = netchg;
                NetChgPct = netchgpct;
                DataIndex = idx;
            }

            public double Value
            {
                get { return NetChg; }
            }

            public DateTime Time
            {
                get { return mTime; }
            }

            /// <summary>
            /// Through the data source interface the value is the whole record, so consumers can
            /// read both NetChg and NetChgPct. The chart-point Value exposes only the amount.
            /// </summary>
            object DataProvider.IDataSourceValue.Value
            {
                get { return this; }
            }
        }

        private static readonly DataProvider.DataDefinition DataDef;

        static PercentNetChangeStudy()
        {
            DataDef = new DataProvider.DataDefinition("NetChg", typeof(NetChgValue));

            // The NetChg field is the primary value, matching NetChgValue.Value. NetChgPct is
            // looked up by name for the scale range and the plot, so these field names must stay
            // in step with the strings used in GetScaleValueRange and DrawChartPlot.
            DataDef.AddDataField(new DataProvider.DataField<NetChgValue, double>("NetChg", v => v.NetChg, true, "{0:N2}", true, true));
            DataDef.AddDataField(new DataProvider.DataField<NetChgValue, double>("NetChgPct", v => v.NetChgPct, false, "{0:N2}", false, true));
        }

        public event EventHandler<DataProvider.DataSeriesUpdatedEventArgs> DataSourceUpdated;

        #endregion

        #region Configurations

        [Configuration.PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [Configuration.PropertyConfig("Display Net Change Value", "Display the net change value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayNetChgSummary { get; set; } = true;

        [Configuration.PropertyConfig("Display % Net Change Value", "Display the % net change value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayPctNetChgSummary { get; set; } = true;

        #endregion

        public PercentNetChangeStudy(ChartPanel chart, BarInterval interval, MarketData.IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, string.Empty)
        {
            // Forwards series change notifications to subscribers of this study as its own
            // DataSourceUpdated event.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        private NetChangeDisplay mPlot = NetChangeDisplay.PercentNetChange;   // Display 0=Net Change, 1=% Net Change

        //
        //  Configuration:  Plot
        //  Description: Whether to plot net change or % net change.
        //
        [Configuration.PropertyConfig("Plot", "Whether to plot net change or % net change.")]
        [DefaultValue(NetChangeDisplay.PercentNetChange)]
        public NetChangeDisplay Plot
        {
            get { return mPlot; }
            set
            {
                if (mPlot != value)
                {
                    mPlot = value;

                    // clear the value scales on the panel so that they will be updated
                    this.Panel.ClearValueScales();
                    this.Chart.Refresh();
                }
            }
        }

        private Color mLineColor = Color.Blue;

        //
        //  Configuration:  LineColor
        //  Description: The color to draw the plot line.
        //
        [Configuration.PropertyConfig("Line Color", "The color to draw the plot line.")]
        [DefaultValue(typeof(Color), "Blue")]
        public Color LineColor
        {
            get { return mLineColor; }
            set
            {
                mLineColor = value;
            }
        }

        //
        //  Abstract:  LineThickness
        //  Description: The size of the line thickness for drawing the plotted line.  1 = thin, 7 = thickest.
        //
        private int mLineThickness = 1;

        [Configuration.PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0.0, MaxValue = 7.0)]
        [DefaultValue(1)]
        public int LineThickness
        {
            get { return mLineThickness; }
            set
            {
                mLineThickness = value;
            }
        }

        //
        //  Abstract:  Id
        //  Description:  Unique id for the study.  Used for general
        //  identification purposes.
        //
        public override string Id
        {
            get { return UniqueId.ToString(); }
        }

        //
        //  Abstract:  StudyName
        //  Description:  A combination of the study name and parameter settings in
        //  a short string.
        //
        public override string StudyName
        {
            get
            {
                return mPlot == NetChangeDisplay.NetChange ? "NetChg" : "%NetChg";
            }
        }

        //
        //  Abstract:  GetSummary
        //  Decription:  Gets a summary object that contains information about the plotted value at the specified time.
        //  Summary source representing the value at the nearest interval is returned.  If source is null then the
        //  latest scale source value is used.
        //
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty;

            Summary summary = new Summary(SummaryIcon.Line, this.StudyName);

            try
            {
                // not enough data to summarize
                if (mData.Count == 0)
                {
                    return summary;
                }

                NetChgValue value = null;

                // DateTime.MaxValue is the caller's signal for the latest value rather than a
                // lookup by time.
                if (time != DateTime.MaxValue)
                {
                    // If the cast fails or no item is found, value is null. The dereference below
                    // then throws, is caught and logged, and the bare title summary is returned.
                    value = mData.GetNearestItem(time) as NetChgValue;
                }
                else
                {
                    // Use latest value.
                    value = mData.GetLastItem() as NetChgValue;
                }

                // When both summary options are off, the final branch still shows the percentage,
                // so some value is always displayed.
                string summaryText;
                if (DisplayNetChgSummary && DisplayPctNetChgSummary)
                    summaryText = $"{StudyName}  {(value.NetChg >= 0 ? "+" : "")}{Market.PriceToDisplay(value.NetChg)} ({(value.NetChg >= 0 ? "+" : "")}{value.NetChgPct:F2}%)";
                else if (DisplayNetChgSummary)
                    summaryText = $"{StudyName}  {(value.NetChg >= 0 ? "+" : "")}{Market.PriceToDisplay(value.NetChg)}";
                else
                    summaryText = $"{StudyName}  {(value.NetChg >= 0 ? "+" : "")}{value.NetChgPct:F2}%";

                // The colour and icon follow the amount. The percentage always has the same sign
                // unless the settlement price is negative.
                if (value.NetChg < 0.0)
                {
                    summary = new Summary(SummaryIcon.NetChgDown, summaryText, Chart.DisplayProperties.NegativeValColor, Summary.TextAlignment.Left);
                }
                else if (value.NetChg > 0.0)
                {
                    summary = new Summary(SummaryIcon.NetChgUp, summaryText, Chart.DisplayProperties.PositiveValColor, Summary.TextAlignment.Left);
                }
                else
                {
                    summary = new Summary(SummaryIcon.Empty, summaryText);
                    summary.TextAlign = Summary.TextAlignment.Left;
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("NetChangeStudy.GetSummary(), Error: {0}", ex);
            }

            return summary;
        }

        //
        //  Abstract:  DefaultPosition
        //  Description:  The default position of the study if it is added to a chart.
        //
        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Separate; }
        }

        //
        //  Method:  CreateValueScale()
        //  Description:  Creates the default value scale to be used for this
        //  panel.
        //
        public override Scales.IValueScale CreateValueScale()
        {
            if (mPlot == NetChangeDisplay.NetChange)
            {
                Scales.ValueScaleOptions opt = new Scales.ValueScaleOptions();
                opt.BehaviorOptions |= ScaleBehavior.ScaleTight;
                Scales.ValueScale plotScale = new Scales.ValueScale(Panel, opt);
                plotScale.ScaleLabelFormatter = new Format.MarketPriceFormatter(Market);
                return plotScale;
            }
            else
            {
                Scales.ValueScaleOptions opt = new Scales.ValueScaleOptions();
                opt.BehaviorOptions |= ScaleBehavior.ScaleTight;
                // Percentage mode uses fixed 0.5 minor steps and two decimals. Amount mode formats
                // labels in the market's own price style instead.
                opt.FixedMinorUnit = 0.5;
                Scales.ValueScale plotScale = new Scales.ValueScale(Panel, opt);
                plotScale.Decimals = 2;
                return plotScale;
            }
        }

        //
        //  Abstract:  GetScaleValueRange
        //  Description:  Returns the minimum and maximum values associated with
        //  the specified time range.  Used to determine the automatic value
        //  scaling from the current time range.
        //
        public override Types.Range<double> GetScaleValueRange(TimeRange range)
        {
            if (mPlot == NetChangeDisplay.NetChange)
            {
                return mData.GetValueRange(range);
            }
            else
            {
                // The range is taken from the field that is actually plotted, so the scale fits
                // the percentage values and not the amounts.
                return mData.GetValueRange(range, DataDefinition["NetChgPct"]);
            }
        }

        //
        //  Abstract:  GetTimeRange
        //  Description:  Returns the valid time range for this study. Used for
        //  validating any requests for display.
        //
        public override TimeRange GetTimeRange()
        {
            return BarData.SeriesTimeRange;
        }

        //
        //  Abstract:  PreceedingIntervals
        //  Description:  Specifies how many preceeding intervals are required
        //  for this study to be plotted at the beginning of the range.
        //
        public override int PreceedingIntervals
        {
            get 
            {
                // Each point needs only its own bar and an earlier settlement, so no warm-up bars
                // are required.
                return 0; 
            }
        }

        #region Event Handlers

        //
        //  Event Handler:  OnDataSourceUpdated
        //  Description:  Occurs when the data series has been updated. Passes
        //  the notification on to the subscribers of this data provider.
        //
        private void OnDataSourceUpdated(DataProvider.DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("PercentNetChangeStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        //
        //  Event Handler:  OnUpdateStudy
        //  Description:  Occurs when new data has been updated. Update
        //  the display to reflect the changes.
        //
        protected override void OnUpdateStudy()
        {
            if (mData.Count == 0)
            {
                ComputeStudy(null);
            }
            else
            {
                // Restarting from the last stored point lets a still-forming final bar be
                // refreshed without recomputing the whole history.
                NetChgValue last = mData.GetLastItem() as NetChgValue;

                ComputeStudy(last);
            }
        }

        //
        //  Event Handler:  OnRecomputeStudy
        //  Description:  Occurs when every bar needs to be computed, because
        //  everything else was dirty.
        //
        protected override void OnRecomputeStudy()
        {
            // Recalculate study from beginning
            mData.Clear();
            ComputeStudy(null);
        }

        //
        //  Event Handler: OnPaintStudy
        //  Description:  Occurs when the screen needs to be redrawn
        //
        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        //
        //  Event Handler: OnResetStudy
        //  Description:  Occurs when the study has been reset.
        //
        protected override void OnResetStudy()
        {
            // A reset only empties the series. Points are rebuilt by the next update or recompute.
            mData.Clear();
        }

        #endregion

        #region Properties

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

        #endregion

        #region Methods

        public Configuration.IConfigCategory ConfigCategory
        {
            get
            {
                return Panel.ConfigCategory;
            }
        }

        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        public bool IsEnabled(string propertyname)
        {
            // Both summary-content options are only editable while the summary as a whole is
            // switched on.
            if (propertyname == "DisplayNetChgSummary" || propertyname == "DisplayPctNetChgSummary")
            {
                return DisplaySummary;
            }

            return IsPropertyEnabled(propertyname);
        }

        private void DrawChartPlot(PaintArgs p)
        {
            // The hit cache is cleared only on buffered paints, so unbuffered overlay paints keep
            // the existing hit targets.
            if (p.IsBuffered)
            {
                ClearHitCache();
            }

            if (p.PlotRange.IsEmpty ||
                BarData.Count == 0)
            {
                return;
            }

            GraphicsState state = p.Graphics.Save();
            try
            {
                using (DisposableCollection dc = new DisposableCollection())
                {
                    // Every pen is added to the collection so all are disposed when the using
                    // block ends, even if drawing throws.
                    Pen blackPen = new Pen(Color.Black);
                    dc.Add(blackPen);

                    Color backColor = Color.Black;
                    // The zero line is drawn white on a dark plot background and black on a light
                    // one, so it stays visible.
                    if (Chart.ChartProperties.PlotBackgroundColor.GetBrightness() < .5f)
                    {
                        backColor = Color.White;
                    }
                    Pen dashedPen = new Pen(backColor);
                    dashedPen.DashStyle = DashStyle.Dash;
                    dc.Add(dashedPen);

                    // pen for plotting study line
                    Pen netChgPen = new Pen(mLineColor, mLineThickness);
                    dc.Add(netChgPen);

                    float barWidth = Studies.BarStudy.GetBarWidth(p.TimeScale.IntervalSize, true);
                    float halfBarWidth = barWidth / 2;

                    // draw center line
                    GraphicsState temp = p.Graphics.Save();
                    try
                    {
                        // The zero position is rounded to a whole pixel and drawn with HighSpeed
                        // smoothing so the dashed line stays crisp. The temporary graphics state
                        // restores the smoothing mode afterwards.
                        float lineY = (float)Math.Round(p.ValueScale.ValuePosition(0), MidpointRounding.ToEven);
                        p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;
                        p.Graphics.DrawLine(dashedPen, p.PlotRect.Left, lineY, p.PlotRect.Right, lineY);
                    }
                    catch(Exception ex)
                    {
                        Tracing.ErrorTrace("PercentNetChangeStudy.DrawChartPlot(), Render error drawing center line. {0}", ex);
                    }
                    finally
                    {
                        p.Graphics.Restore(temp);
                    }

                    // draw the net change line
                    this.DrawLinePlot(p, netChgPen, mData, DataDefinition[mPlot == NetChangeDisplay.NetChange ? "NetChg" : "NetChgPct"]);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("PercentNetChangeStudy.DrawChartPlot(), Render failed. {0}", ex);
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }

        //
        //  Method:  ComputeStudy
        //  Decription:  Performs the necessary computations to get all the
        //  values of the data series ready for plotting.  Computes the new
        //  data points from the specified starting data point.
        //
        private void ComputeStudy(NetChgValue startpt)
        {
            if (BarData.Count == 0)
            {
                return;
            }

            // all data points that we are computing
            mData.BeginUpdate();

            try
            {
                int idx = 0;
                if (startpt != null)
                    idx = startpt.DataIndex;

                // The loop restarts at the index of the last stored point, not the one after it,
                // so the last bar is computed again on every update. Whether the series then
                // replaces or duplicates that point depends on DataSeries.AddDataPoint.
                for (int i = idx; i < BarData.Count; i++)
                {
                    ChartData.IBarDataPoint bar = BarData[i];

                    // find nearest settlement price
                    ChartData.Settlement settlement = BarData.Settlements.GetClosestSmallerItem(bar.Time);
                    if (settlement != null)
                    {
                        // Each bar is measured against the latest settlement strictly earlier than
                        // its time, so bars before the first settlement get no point at all.
                        // Example: settlement 100.00 and close 101.50 give an amount of 1.50 and a
                        // percentage of 1.5.
                        var netChgAmt = bar.Close - settlement.Price;
                        // The percentage is relative to the settlement price, so a zero settlement
                        // price yields infinity or NaN rather than an exception.
                        var netChgPct = (netChgAmt / settlement.Price) * 100;
                        // add computation to data source
                        mData.AddDataPoint(new NetChgValue(bar.Time, netChgAmt, netChgPct, i));
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("NetChangeStudy.ComputeStudy(), Computation failed. {0}", ex);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        #endregion

        #region Data Provider

        //
        //  DataDefinition:  DataSource
        //  Description:  Provides access to the data provider for the current study.
        //
        public DataProvider.DataDefinition DataDefinition
        {
            get { return DataDef; }
        }

        //
        //  Data:  DataSource
        //  Description:  Provides acccess to the data source for the current study.
        //
        public DataProvider.IDataSource Data
        {
            get { return mData; }
        }
        #endregion

        #region IDataSource

        private ChartData.DataSeries mData = new ChartData.DataSeries();

        #endregion
    }
}
