using System;
using System.Drawing;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.UserObjects;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.DataProvider.Specialized;

namespace DALLEDEX.T4Chart.UserObjects
{
    /// <summary>
    /// The AVWAP is an object to draw an anchored VWAP, with optional
    /// standard deviation bands, on the grid.
    /// </summary>
    [ConfigurableAttribute("AVWAP", "Draws an trendLine on the chart.", UserDefaults = true)]
    class AVWAP : ComputedUserObject, IConfigurable
    {
        private BarVWAP mVWAP = null;

        [PropertyConfig("Label", "Label to display on the summary for this VWAP.", 0)]
        [DefaultValue("AVWAP")]
        [DefaultOverridable(false)]
        public string Label { get; set; } = "Anchored VWAP";

        [PropertyConfig("Price Type", "The price to use in computing the average [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].")]
        [DefaultValue(MAPriceType.Typical)]
        [RecomputeOnChange]
        public MAPriceType PriceType { get; set; } = MAPriceType.Typical;

        [PropertyConfig("Std Deviations", "The number of standard deviations to chart above and below the VWAP.", MinValue = 0, MaxValue = 20, ValueIncrement = 0.25, DisplayDecimals = 2)]
        [DefaultValue(2.0)]
        [RecomputeOnChange]
        public double StdDeviations { get; set; } = 2;

        [PropertyConfig("VWAPLine Color", "The color to draw the VWAP line.")]
        [DefaultValue(typeof(Color), "Blue")]
        public Color LineColor { get; set; } = Color.Blue;

        [PropertyConfig("Band Line Color", "The color to draw the band lines.")]
        [DefaultValue(typeof(Color), "Green")]
        public Color BandLineColor { get; set; } = Color.Green;

        /// <summary>
        /// The thickness (in pixels) of the VWAP and band lines.
        /// </summary>
        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7)]
        [DefaultValue(1)]
        public int LineThickness { get; set; } = 1;

        /// <summary>
        /// This flag indicates whether this VWAP should display it's summary information,
        /// displaying the value of the VWAP at the current cursor location.
        /// </summary>
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display VWAP Value", "Display the VWAP value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayVWAPSummary { get; set; } = true;

        [PropertyConfig("Display Band Values", "Display the VWAP band values.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayBandSummary { get; set; } = true;

        /// <summary>
        /// The standard constructor.
        /// </summary>
        public AVWAP()
        { }

        /// <summary>
        /// Construct a new AVWAP object anchored at the first of the
        /// specified anchor points.
        /// </summary>
        /// <param name="panel">The panel this object is drawn on.</param>
        /// <param name="market">The market this object is computed for.</param>
        /// <param name="points">The anchor points; the first one is the VWAP anchor.</param>
        /// <param name="active">Whether the object is created with an active handle.</param>
        public AVWAP(ChartPanel panel, StudyMarket market, AnchorPoint[] points, bool active)
            : base(panel, market, new AnchorPoint[] { points[0] }, active ? new ObjectHandle(new Point(0, 0), 1) : null)
        {
            // The VWAP is built here rather than on first paint, so TimeRange, ValueRange and
            // summaries have data as soon as the object exists.
            OnUpdate();
        }

        #region ISerialize Members

        /// <summary>
        /// Returns the name of this object, "AVWAP".
        /// </summary>
        public string ObjectName { get { return "AVWAP"; } }

        /// <summary>
        /// Returns a unique guid to identify each AVWAP on the chart.
        /// </summary>
        public string ObjectId { get { return this.Guid.ToString(); } }

        public string Category { get { return "UserObject"; } }

        public bool FilterProperty(string propertyname)
        {
            return false;
        }

        public bool IsEnabled(string propertyname)
        {
            return true;
        }

        #endregion

        /// <summary>
        /// Returns this objects type: <see cref="ChartTool.AVWAP"/>.
        /// </summary>
        public override ChartTool Type { get { return ChartTool.AVWAP; } }

        protected override void OnRecompute()
        {
            BarDataSeries series = this.BarData;
            if (series != null)
            {
                IBarDataPoint bar = series[Points[0].Time];
                if (bar != null)
                {
                    double newprice = bar.GetBarPrice(this.PriceType);
                    // The anchor price is replaced by the bar's price for the chosen price type,
                    // so a change of PriceType also moves the anchor handle onto the new price.
                    Points[0] = new AnchorPoint(Points[0].Time, Points[0].Offset, newprice);
                }
            }

            // Clearing the cached VWAP makes Update build a new one from the anchor time, because
            // BarVWAP takes the price type and anchor only when it is constructed.
            mVWAP = null;
            Update();
        }

        /// <summary>
        /// Called to check if this object can finish computing with its currently bound data.
        /// </summary>
        /// <returns>True if this object needs more data to finish calculations successfully.</returns>
        public override bool NeedsAdditionalData()
        {
            // More data is needed when no VWAP exists yet, or when the loaded series starts after
            // the anchor time, since the average must begin at the anchor bar.
            if (mVWAP == null || (mVWAP.Data.Count > 0 && mVWAP.Data.GetFirstItem().Time > Points[0].Time))
                return true;
            return false;
        }

        /// <summary>
        /// Draw this object using the specified paint arguments.
        /// </summary>
        /// <param name="p">The graphics and scales to paint with.</param>
        protected override void OnPaint(PaintArgs p)
        {
            // If there is still no bar data, mVWAP stays null and the use of mVWAP.Data below
            // throws; the catch then traces the error and no line is drawn.
            if (mVWAP == null)
                Update();

            // The graphics state is saved and restored around the line drawing, so a change made
            // while drawing cannot leak into the handle drawing or into other objects.
            System.Drawing.Drawing2D.GraphicsState gstate = p.Graphics.Save();

            try
            {
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    Pen linepen = new Pen(this.LineColor, (float)this.LineThickness);
                    linepen.EndCap = System.Drawing.Drawing2D.LineCap.Round;
                    disposables.Add(linepen);

                    Pen bandpen = new Pen(this.BandLineColor, (float)this.LineThickness);
                    bandpen.EndCap = System.Drawing.Drawing2D.LineCap.Round;
                    disposables.Add(bandpen);

                    // draw the VWAP line
                    //
                    DrawStepPlot(p, linepen, mVWAP.Data, mVWAP.DataDefinition["VWAP"], DateTime.MinValue);

                    // draw the VWAP band lines, if needed
                    //
                    if (StdDeviations > 0)
                    {
                        // The wrapper derives TOP and BOT fields from the VWAP and STDDEV fields
                        // scaled by StdDeviations, so the bands share one step-plot routine with
                        // the VWAP line.
                        BandDataSourceWrapper bdswrapper = new BandDataSourceWrapper(mVWAP.Data, mVWAP.DataDefinition["VWAP"], mVWAP.DataDefinition["STDDEV"], StdDeviations, true);

                        DrawStepPlot(p, bandpen, bdswrapper, bdswrapper.DataDefinition["TOP"], DateTime.MinValue);
                        DrawStepPlot(p, bandpen, bdswrapper, bdswrapper.DataDefinition["BOT"], DateTime.MinValue);
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("AVWAP.OnPaint(), Exception during rendering: {0}", e.ToString());
            }
            finally
            {
                p.Graphics.Restore(gstate);
            }

            // draw the anchor handles if the necessary...
            try
            {
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    AnchorPoint endpoint = Points[0];
                    Point ep = GetAnchorPointPosition(endpoint);

                    // if selected, draw the anchor handles
                    //
                    if (this.ObjectState == ObjectState.Selected || this.ObjectState == ObjectState.GroupSelected || this.ObjectState == ObjectState.Highlighted)
                    {
                        IObjectHandle endhandle = new ObjectHandle(ep, 1);

                        endhandle.PaintHandle(p.Graphics, this.ObjectState);

                        // Registering the handle on each paint is what lets a later drag reach
                        // OnMoveHandle; it happens only while the object is selected,
                        // group-selected or highlighted.
                        RegisterObjectHandle(endhandle);
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.InfoTrace("AVWAP.OnPaint(), Render error. {0}", e.ToString());
            }
        }

        #region IChartObject Members

        /// <summary>
        /// Returns the timerange for this object.
        /// </summary>
        public override TimeRange TimeRange
        {
            get
            {
                // Once computed, the time range covers the whole VWAP series rather than only the
                // single anchor point.
                if (mVWAP != null)
                    return this.mVWAP.Data.TimeRange;

                return base.TimeRange;
            }
        }

        /// <summary>
        /// Returns the range of price values (high, low) for this object.
        /// </summary>
        /// <returns>Returns the range of values this object covers.</returns>
        public override Range<double> ValueRange
        {
            get
            {
                Range<double> range = base.ValueRange;

                if (mVWAP != null)
                {
                    foreach (BarVWAP.VWAPValue value in mVWAP.Data)
                    {
                        // Only the VWAP values widen the range and the bands do not, so band lines
                        // may reach past the autoscaled range.
                        range = range.Expanded(value.VWAP);
                    }
                }

                return range;
            }
        }

        /// <summary>
        /// Returns a bool indicating whether the specific point is over
        /// this user object.
        /// </summary>
        /// <param name="x">The x-coordinate to test.</param>
        /// <param name="y">The y-coordinate to test.</param>
        /// <returns>Returns true if the specific point is over this object, false otherwise.</returns>
        public override bool HitTest(int x, int y)
        {
            // The object counts as hit either on a drawn step segment or on a handle, both of
            // which are registered during paint.
            return (this.PointOnObject(x, y) || this.PointOnHandle(x, y));
        }

        /// <summary>
        /// Creates and computes the VWAP from the bar data if it doesn't exist yet,
        /// otherwise updates it with the latest data.
        /// </summary>
        protected override void OnUpdate()
        {
            if (mVWAP == null)
            {
                BarDataSeries data = this.BarData;
                if (data != null)
                {
                    // The price type and the anchor time are fixed when BarVWAP is built; later
                    // changes to either need mVWAP to be cleared first.
                    mVWAP = new BarVWAP(data, this.PriceType, this.Points[0].Time);
                    mVWAP.ReCompute();
                }
            }
            else
            {
                mVWAP.Update();
            }
        }

        #endregion

        /// <summary>
        /// Returns the summary display information for this object at the specified time.
        /// </summary>
        /// <returns>Returns the VWAP summary, or an empty summary if summaries are not displayed.</returns>
        public override DALLEDEX.T4Chart.Studies.Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Studies.Summary.Empty;

            if (mVWAP == null || mVWAP.Data.Count == 0)
            {
                return new Studies.Summary(SummaryIcon.Line, this.Label + "  " + "--", LineColor);
            }

            BarVWAP.VWAPValue value = null;
            // DateTime.MaxValue asks for the latest value instead of the one nearest a cursor
            // time.
            if (time != DateTime.MaxValue)
                value = mVWAP.Data.GetNearestItem(time) as BarVWAP.VWAPValue;
            else
                value = mVWAP.Data.GetLastItem() as BarVWAP.VWAPValue;

            List<string> valueStr = new List<string>();

            // The lower band comes first and the upper band last, so the summary reads low - VWAP
            // - high; with StdDeviations 2, VWAP 100 and StdDev 1.5 it reads 97 - 100 - 103.
            if (DisplayBandSummary)
                valueStr.Add(Panel.FormatValue(Market, value.VWAP - StdDeviations * value.StdDev));
            if (DisplayVWAPSummary)
                valueStr.Add(Panel.FormatValue(Market, value.VWAP));
            if (DisplayBandSummary)
                valueStr.Add(Panel.FormatValue(Market, value.VWAP + StdDeviations * value.StdDev));

            if (valueStr.Count > 0)
                return new Studies.Summary(SummaryIcon.Line, this.Label + " " + string.Join(" - ", valueStr), this.LineColor);

            // With both value flags off, only the label is shown.
            return new Studies.Summary(SummaryIcon.Line, this.Label, this.LineColor);
        }

        protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
        {
            BarDataSeries series = this.BarData;
            if (series != null)
            {
                // A drag snaps to the nearest bar, and the anchor price becomes that bar's price
                // for the chosen price type, so the handle always sits on the data.
                IBarDataPoint bar = series.GetNearestBar(newpt.Time);
                if (bar != null)
                {
                    double newprice = bar.GetBarPrice(this.PriceType);
                    newpt = new AnchorPoint(newpt.Time, newpt.Offset, newprice);
                }
            }

            Points[0] = newpt;
            // A new anchor means a new starting bar, so the whole VWAP is rebuilt rather than
            // updated.
            mVWAP = null;
            Update();
        }

        /// <summary>
        /// Moving the whole object is ignored on purpose; the anchor can change only by dragging
        /// its handle.
        /// </summary>
        protected override void OnMoveObject(AnchorPoint[] startpoints, int dx, int dy)
        {
            // Cannot move the object...
        }

        /// <summary>
        /// Each value is drawn as a flat segment from its own x to the next value's x, with a
        /// vertical step where values change; x is shifted left by half a bar so steps fall on bar
        /// edges.
        /// </summary>
        protected void DrawStepPlot(PaintArgs p, Pen linepen, IDataSource data, DataField field, DateTime extendto)
        {
            if (field == null)
            {
                Tracing.ErrorTrace("AVWAP.DrawStepPlot(), 'field' parameter is null.");
                return;
            }

            if (data == null || data.Count == 0)
                return;

            // With an interval of 10 pixels, halfsize is 5, so a bar centred at x = 100 covers x =
            // 95 to 105.
            float size = p.TimeScale.IntervalSize;
            float halfsize = size / 2.0F;

            using (DisposableCollection disposables = new DisposableCollection())
            {
                IDataSourceValue prevvalue = null;
                IDataSourceValue lastvalue = data.GetLastItem();
                DateTime lastvaluetime = DateTime.MinValue;

                // go through the data values, pairing sequential values
                // from left to right...
                //
                foreach (IDataSourceValue value in data.GetPointsBetween(p.PlotRange, RangeType.First))
                {
                    // lastvaluetime is assigned here but is not read later in this method.
                    lastvaluetime = value.Time;

                    // draw the vertical step from the previous value
                    //
                    if (prevvalue != null)
                    {
                        int prevx = (int)Math.Round(p.TimeScale.GetTimePosition(prevvalue.Time), 0);
                        int x = (int)Math.Round(p.TimeScale.GetTimePosition(value.Time), 0);

                        double prevval = (double)field.GetFieldValue(prevvalue);
                        double val = (double)field.GetFieldValue(value);

                        int prevy = (int)Math.Round(p.ValueScale.ValuePosition(prevval), 0);
                        int y = (int)Math.Round(p.ValueScale.ValuePosition(val), 0);

                        p.Graphics.DrawLine(linepen, x - halfsize, prevy, x - halfsize, y);
                        // Each drawn segment is registered as a region, which is what
                        // PointOnObject tests against in HitTest.
                        this.RegisterObjectRegion(new T4Chart.Util.LineFRegion(x - halfsize, prevy, x - halfsize, y));
                    }

                    // if there's a next value, then draw a line to the next value
                    // if there's not, draw a tick to the right, extending to the full interval length.
                    //
                    IDataSourceValue nextvalue = data.GetNextItem(value.Time);

                    // GetNextItem is looked up in the full data, not just the visible range, so
                    // the last visible segment still runs to the next bar off screen.
                    if (nextvalue != null)
                    {
                        int x = (int)Math.Round(p.TimeScale.GetTimePosition(value.Time), 0);
                        int nextx = (int)Math.Round(p.TimeScale.GetTimePosition(nextvalue.Time), 0);

                        double val = (double)field.GetFieldValue(value);
                        int py = (int)Math.Round(p.ValueScale.ValuePosition(val), 0);

                        p.Graphics.DrawLine(linepen, x - halfsize, py, nextx - halfsize, py);
                        this.RegisterObjectRegion(new T4Chart.Util.LineFRegion(x - halfsize, py, nextx - halfsize, py));
                    }
                    else
                    {
                        int x = (int)Math.Round(p.TimeScale.GetTimePosition(value.Time), 0);

                        double val = (double)field.GetFieldValue(value);
                        int y = (int)Math.Round(p.ValueScale.ValuePosition(val), 0);

                        // For the final value the tick spans its own bar, from x - halfsize to x +
                        // halfsize.
                        p.Graphics.DrawLine(linepen, x - halfsize, y, x + halfsize, y);
                        this.RegisterObjectRegion(new T4Chart.Util.LineFRegion(x - halfsize, y, x + halfsize, y));
                    }

                    prevvalue = value;
                }
            }
        }
    }
}
