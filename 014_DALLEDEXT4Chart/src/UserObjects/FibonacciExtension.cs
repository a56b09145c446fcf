/*
 * Draws a three-anchor Fibonacci extension: a dashed path from anchor A to B and on to C, and,
 * once all three anchors are placed, solid horizontal lines out to the plot's right edge at C's
 * value plus each division times the A-to-B move. OnPaint does all drawing and, as it draws,
 * registers hit regions and handles. TimeRange and ValueRange then read the handle positions back,
 * so their result depends on an earlier paint. Dragging a handle goes through OnMoveHandle, which
 * writes the moved anchor into Points by handle id. The division list is shared between the
 * CustomDivisions property, which parses and normalises it, and the paint loop that reads it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.Linq;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.UserObjects;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.UserObjects
{
    /// <summary>
    /// Defines a fibonacci extension object which draws two fibonacci line 
    /// segments to indicate potential support and resistance levels.
    /// </summary>
    [Configurable(
        "Fibonacci Extension",
        "Draws Fibonacci Extension lines on the chart.",
        Version = 2,
        UserDefaults = true)]
    class FibonacciExtension : UserObject, IConfigurable
    {
        /// <summary>
        /// Full-opacity colour for the extension lines and right-edge price labels; the dashed path
        /// and the anchor and percent labels use it with a state-dependent alpha.
        /// </summary>
        private Color mLineColor = Color.Black;
        /// <summary>
        /// Pen width in pixels, also used as the pixel gap between a label and its line.
        /// </summary>
        private int mLineThickness = 1;
        private bool mDisplayLabels = true;
        /// <summary>
        /// Division fractions, where 1.0 means 100%; ParseAndSetCustomDivisions keeps them sorted
        /// ascending without duplicates, and the parameterless constructor leaves the list empty
        /// until CustomDivisions is set.
        /// </summary>
        private List<decimal> mDivisions = new List<decimal>();

        /// <summary>
        /// Constructor
        /// </summary>
        public FibonacciExtension()
            : base()
        { }

        /// <summary>
        /// Constructor with parameters.
        /// </summary>
        public FibonacciExtension(
            ChartPanel chart,
            StudyMarket market,
            AnchorPoint startpt,
            AnchorPoint endpt,
            bool active)
            : base(chart, market, new AnchorPoint[] { startpt, endpt, endpt }, null)
        {
            // The anchors start as start, end, end, so the B-to-C segment has zero length at
            // first; PointsLain of 1 makes OnPaint stop after the A-B and B-C segments, skipping
            // guides, extension lines and all handles.
            PointsLain = 1;
            mDivisions.Add(0.0m);
            // 38.2 / 100 gives the decimal 0.382; the defaults are added in ascending order, the
            // same order ParseAndSetCustomDivisions would produce for the default string.
            mDivisions.Add(new decimal(38.2) / new decimal(100));
            mDivisions.Add(new decimal(0.5));
            mDivisions.Add(new decimal(61.8) / new decimal(100));
            mDivisions.Add(1.0m);
        }

        /// <summary>
        /// Used when all three anchors are already known, so PointsLain is 3 and the full drawing,
        /// handles included, is painted from the start.
        /// </summary>
        public FibonacciExtension(
            ChartPanel chart,
            StudyMarket market,
            AnchorPoint[] points,
            bool active)
            : base(chart, market, points, null)
        {
            PointsLain = 3;
            mDivisions.Add(0.0m);
            mDivisions.Add(new decimal(38.2) / new decimal(100));
            mDivisions.Add(new decimal(0.5));
            mDivisions.Add(new decimal(61.8) / new decimal(100));
            mDivisions.Add(1.0m);
        }

        /// <summary>
        /// Gets the name of the object.
        /// </summary>
        public string ObjectName
        {
            get { return "Fibonacci Extension"; }
        }

        /// <summary>
        /// Gets the id of the object.
        /// </summary>
        public string ObjectId
        {
            get { return Guid.ToString(); }
        }

        /// <summary>
        /// Gets the category of the object.
        /// </summary>
        public string Category
        {
            get { return "UserObject"; }
        }

        /// <summary>
        /// Return true if you with to exclude a propertyell. For example:
        /// public bool FilterProperty(string propertyname)
        /// {
        ///		if(propertyname == "MyPropertyName")
        ///			return true;
        ///		return false;
        /// }	
        /// If you return true for a property, it will not be listed in the properties of this object.
        /// </summary>
        /// <param name="propertyname">Name of the property.</param>
        /// <returns>Return false if you wish to display the property.</returns>
        public bool FilterProperty(string propertyname)
        {
            return false;
        }

        /// <summary>
        /// Return false if your property is always going to be read only in the grid. For Example:
        /// public bool IsEnabled(string propertyname)
        /// {
        ///		if(propertyname == "MyPropertyName")
        ///			return false;
        ///		return true;
        /// }	
        /// 
        /// </summary>
        /// <param name="propertyname"></param>
        /// <returns></returns>
        public bool IsEnabled(string propertyname)
        {
            return true;
        }

        /// <summary>
        /// Returns the tool enum for this object which is used to create an instance
        /// of this object when it is created.
        /// </summary>
        public override ChartTool Type
        {
            get { return ChartTool.FibonacciExtension; }
        }

        /// <summary>
        /// Render the object.
        /// </summary>
        protected override void OnPaint(PaintArgs p)
        {
            try
            {
                using (var disposer = new DisposableCollection())
                {
                    // Alpha 75 of 255 dims the dashed path and its labels in the Normal state;
                    // every other state draws them opaque.
                    int alpha = this.ObjectState == ObjectState.Normal ? 75 : 255;

                    Color lineColor = Color.FromArgb(alpha, mLineColor);

                    // Dashed pen (4 on, 3 off, scaled by pen width) for the A-B-C path and its
                    // horizontal guides, in the state-dependent colour.
                    var linePen = new Pen(lineColor);                   
                    linePen.Width = mLineThickness;
                    linePen.EndCap = LineCap.Round;
                    linePen.DashPattern = new float[] { 4.0F, 3.0F };
                    linePen.DashStyle = DashStyle.Custom;
                    disposer.Add(linePen);

                    // Solid, always opaque pen for the extension lines running to the right edge.
                    var lineextPen = new Pen(mLineColor, mLineThickness);
                    lineextPen.EndCap = LineCap.Round;
                    disposer.Add(lineextPen);

                    // Both fonts follow the chart font; the percent font is one size unit smaller.
                    var font = new Font(Panel.Chart.Font.FontFamily, Panel.Chart.Font.Size, FontStyle.Regular);
                    disposer.Add(font);

                    var percentfont = new Font(Panel.Chart.Font.FontFamily, Panel.Chart.Font.Size - 1, FontStyle.Regular);
                    disposer.Add(percentfont);

                    var labelbrush = new SolidBrush(lineColor);
                    disposer.Add(labelbrush);


                    // One StringFormat serves every label, so each label block sets Alignment and
                    // LineAlignment again before drawing rather than relying on these initial
                    // values.
                    var pstring = new StringFormat(StringFormat.GenericTypographic);
                    pstring.Trimming = StringTrimming.None;
                    pstring.Alignment = StringAlignment.Far;
                    pstring.LineAlignment = StringAlignment.Far;
                    pstring.FormatFlags |= StringFormatFlags.NoWrap;
                    disposer.Add(pstring);

                    // Anchors A, B and C converted to pixel positions; screen y grows downward, so
                    // a smaller Y is higher on screen.
                    Point ptA = GetAnchorPointPosition(Points[0]);
                    Point ptB = GetAnchorPointPosition(Points[1]);
                    Point ptC = GetAnchorPointPosition(Points[2]);

                    p.Graphics.DrawLine(linePen, ptA, ptB);
                    RegisterObjectRegion(new LineRegion(ptA, ptB));

                    // Vertical nudge for the anchor labels; the A label block may flip its sign
                    // and the B label block works from whatever sign that left, so the two blocks
                    // must stay in this order.
                    float labeloffset = mLineThickness;
                    if (mDisplayLabels)
                    {
                        string alabel = string.Format("{0}", Panel.Chart.GetFormattedPrice(Market, Points[0].Value));

                        // Near starts the text at the anchor's x and runs right, Far ends it
                        // there. When A is above B, LineAlignment Far puts the label above A and
                        // the negative offset lifts it by the thickness; otherwise it sits below
                        // A.
                        if (ptA.X < ptB.X)
                        {
                            pstring.Alignment = StringAlignment.Near;
                        }
                        else
                        {
                            pstring.Alignment = StringAlignment.Far;
                        }
                        if (ptA.Y < ptB.Y)
                        {
                            pstring.LineAlignment = StringAlignment.Far;
                            labeloffset *= -1;
                        }
                        else
                        {
                            pstring.LineAlignment = StringAlignment.Near;
                        }

                        p.Graphics.DrawString(alabel, font, labelbrush, ptA.X, ptA.Y+labeloffset, pstring);                   
                    }
                    
                    p.Graphics.DrawLine(linePen, ptB, ptC);
                    RegisterObjectRegion(new LineRegion(ptB, ptC));

                    if (mDisplayLabels)
                    {
                        string blabel = string.Format("{0}", Panel.Chart.GetFormattedPrice(Market, Points[1].Value));

                        // The B label mirrors A's alignments. Example: A at (100, 50), B at (200,
                        // 150) gives an A label running right and above A with offset -1, then a B
                        // label ending at B's x, below B, still drawn with offset -1.
                        if (ptA.X < ptB.X)
                        {
                            pstring.Alignment = StringAlignment.Far;
                        }
                        else
                        {
                            pstring.Alignment = StringAlignment.Near;
                        }
                        if (ptA.Y < ptB.Y)
                        {
                            pstring.LineAlignment = StringAlignment.Near;
                        }
                        else
                        {
                            pstring.LineAlignment = StringAlignment.Far;
                            labeloffset *= -1;
                        }

                        p.Graphics.DrawString(blabel, font, labelbrush, ptB.X, ptB.Y+labeloffset, pstring);                   
                    }

                    // With fewer than three anchors placed, painting ends here; the using block
                    // still disposes the pens, fonts, brush and format.
                    if (PointsLain < 3)
                        return;

                    // Dashed guides: one at A's height out to B's x, one at B's height back to A's
                    // x, framing the A-to-B move.
                    p.Graphics.DrawLine(linePen, ptA.X, ptA.Y, ptB.X, ptA.Y);
                    p.Graphics.DrawLine(linePen, ptB.X, ptB.Y, ptA.X, ptB.Y);
                    RegisterObjectRegion(new LineRegion(ptA.X, ptA.Y, ptB.X, ptA.Y));
                    RegisterObjectRegion(new LineRegion(ptB.X, ptB.Y, ptA.X, ptB.Y));
                    
                    // Extension lines run from C's x to the plot's right edge, so none are drawn
                    // when C is at or past that edge.
                    if (ptC.X < p.PlotRect.Right)
                    {
                        List<decimal> fibuniqdivs = new List<decimal>();
                        fibuniqdivs.AddRange(mDivisions);

                        foreach (var fibdiv in fibuniqdivs)
                        {
                            double ext = (double)fibdiv;
                            // Example: A at 100, B at 120, C at 110 and division 0.618 give 110 +
                            // 20 × 0.618 = 122.36; division 0 puts a line at C's own level and 1
                            // gives 130. A downward A-to-B move makes the difference negative and
                            // places the lines below C.
                            double lastprice = (Points[1].Value - Points[0].Value);
                            double targprice = Points[2].Value + (lastprice * ext);
                            // Rounding to the value scale happens before the pixel conversion, so
                            // the line and its price label use the same rounded value.
                            targprice = p.ValueScale.RoundToScale(targprice);

                            // Whole-pixel y keeps the drawn line and its registered region on the
                            // same row.
                            float extendedY = (float)Math.Round(p.ValueScale.ValuePosition(targprice), 0);

                            p.Graphics.DrawLine(lineextPen, ptC.X, extendedY, p.PlotRect.Right, extendedY);
                            RegisterObjectRegion(new LineFRegion(ptC.X, extendedY, p.PlotRect.Right, extendedY));

                            if (mDisplayLabels)
                            {
                                pstring.Alignment = StringAlignment.Near;
                                pstring.LineAlignment = StringAlignment.Far;
                                // Shows the division with one decimal, e.g. 0.618 as 61.8%, one
                                // font height right of C and just above the line; N1 formats with
                                // the current culture.
                                string pctlabel = string.Format("{0:N1}%", ext * 100);
                                p.Graphics.DrawString(pctlabel, percentfont, labelbrush, ptC.X + percentfont.Height, extendedY - mLineThickness, pstring);

                                string label = string.Format("{0}", Panel.Chart.GetFormattedPrice(Market, targprice));
                                // The price label is drawn at the right edge of the plot, and each
                                // rectangle it returns is registered as part of the object.
                                var pricelabelAreas = DrawingUtil.DrawPriceLabel(p.Graphics, font, p.PlotRect,
                                    DrawingUtil.PriceLabelPosition.Right, extendedY, label, mLineColor);

                                foreach (RectangleF r in pricelabelAreas)
                                    RegisterObjectRegion(new RectFRegion(r));


                            }
                        }
                    }

                    // Only in these states are the anchor handles painted and registered; their
                    // ids 1 to 3 are the ones OnMoveHandle maps to Points[0] to Points[2].
                    if (this.ObjectState == ObjectState.Selected ||
                        this.ObjectState == ObjectState.GroupSelected ||
                        this.ObjectState == ObjectState.Highlighted)
                    {
                        //
                        // Register handles so they can be selected.
                        //

                        IObjectHandle a = new ObjectHandle(ptA, 1);
                        IObjectHandle b = new ObjectHandle(ptB, 2);
                        IObjectHandle c = new ObjectHandle(ptC, 3);


                        a.PaintHandle(p.Graphics, ObjectState);
                        b.PaintHandle(p.Graphics, ObjectState);
                        c.PaintHandle(p.Graphics, ObjectState);

                        RegisterObjectHandle(a);
                        RegisterObjectHandle(b);
                        RegisterObjectHandle(c);


                    }

                    // Register the corner handles

                    IObjectHandle cnrA = new ObjectHandle(new Point((int)p.PlotRect.Right, Math.Max(ptA.Y, Math.Max(ptB.Y, ptC.Y))), 4);
                    // Both corner handles sit on the plot's right edge at the lowest and highest
                    // screen y of the three anchors and are registered in every state once all
                    // anchors are placed. Their id 4 matches no case in OnMoveHandle, and
                    // TimeRange reads them to stretch the object's extent to the right edge.
                    IObjectHandle cnrB = new ObjectHandle(new Point((int)p.PlotRect.Right, Math.Min(ptA.Y, Math.Min(ptB.Y, ptC.Y))), 4);
                    RegisterObjectHandle(cnrA);
                    RegisterObjectHandle(cnrB);
                }
            }
            catch (Exception ex)
            {
                // Any drawing exception is logged and swallowed, so the chart keeps painting while
                // the rest of this object stays undrawn for this pass; the using block has already
                // disposed its resources.
                Tracing.InfoTrace("FibonacciExtension.PaintUserObject(), Render error. {0}", ex.ToString());
            }
        }

        /// <summary>
        /// Gets the range of date times of the object.
        /// </summary>
        public override TimeRange TimeRange
        {
            get
            {
                var range = base.TimeRange;

                // With no handles registered the range is stretched to DateTime.MaxValue, leaving
                // it open-ended.
                if (ObjectHandles.Length == 0)
                    return range.Expanded(DateTime.MaxValue);

                // Do not use points but rather the object handles. Object handles will
                // not actually be updated until while rendering. Since this is called
                // after rendering, it will not be a problem.

                foreach (ObjectHandle handle in ObjectHandles)
                {
                    // Each handle's pixel position is mapped back to an anchor and then a time, so
                    // the right-edge corner handles extend the range to the time at the plot's
                    // right edge.
                    AnchorPoint apt = GetPositionAnchorPoint(handle.Position.X, handle.Position.Y, false, true);
                    DateTime dt = GetAnchorPointTime(apt);

                    range = range.Expanded(dt);
                }

                return range;
            }
        }

        /// <summary>
        /// Gets the range of values for this object.
        /// </summary>
        public override T4Grid.Types.Range<double> ValueRange
        {
            get
            {
                var range = base.ValueRange;

                // Each handle's pixel position is mapped back to a value and added; with no
                // handles registered the base range is returned unchanged.
                foreach (ObjectHandle handle in ObjectHandles)
                {
                    AnchorPoint apt = GetPositionAnchorPoint(handle.Position.X, handle.Position.Y, false, true);
                    range = range.Expanded(apt.Value);
                }

                return range;
            }
        }

        /// <summary>
        /// Stored as given and used on the next paint; the dashed path and the anchor and percent
        /// labels apply the state alpha to it, while the extension lines and price labels do not.
        /// </summary>
        [PropertyConfig("Line Color", "The color to draw the pitchfork lines.", 0)]
        [DefaultValue(typeof(Color), "Red")]
        [DefaultOverridable(true)]
        public Color LineColor
        {
            get { return mLineColor; }
            set
            {
                mLineColor = value;
            }
        }

        /// <summary>
        /// Used directly as pen width and label gap; the 0 to 7 limits live in the attribute, and
        /// the setter does not enforce them.
        /// </summary>
        [PropertyConfig("Thickness", "The thickness of the extension lines.", 0, MinValue = 0, MaxValue = 7)]
        [DefaultValue(1)]
        [DefaultOverridable(true)]
        public int Thickness
        {
            get { return mLineThickness; }
            set { mLineThickness = value; }
        }

        [PropertyConfig("Custom Divisions", "Comma-separated list of custom divisions to render the scale.", 0)]
        [DefaultValue("0, 38.2, 50, 61.8, 100")]
        [DefaultOverridable(true)]
        public string CustomDivisions
        {
            get
            {
                List<string> divs = new List<string>();
                foreach (decimal div in mDivisions)
                {
                    // Each fraction is scaled back to percent so the text round-trips through the
                    // setter, which divides by 100; invariant culture keeps '.' as the decimal
                    // point.
                    divs.Add((div * 100).ToString(CultureInfo.InvariantCulture));
                }
                return string.Join(", ", divs.ToArray());
            }
            set
            {
                // Replaces the whole list; entries that fail to parse are dropped silently, so an
                // empty or wholly unparseable string leaves no divisions and no extension lines.
                ParseAndSetCustomDivisions(value);
            }
        }

        /// <summary>
        /// Governs all text: the A and B price labels and, on each extension line, both the percent
        /// label and the right-edge price label.
        /// </summary>
        [PropertyConfig("Display Labels", "Whether to display the price labels on the extensions or not.", 0)]
        [DefaultValue(true)]
        [DefaultOverridable(true)]
        public bool DisplayLabels
        {
            get
            {
                return mDisplayLabels;
            }
            set
            {
                mDisplayLabels = value;
            }
        }

        /// <summary>
        /// Parse and set the custom divisions.
        /// </summary>
        /// <param name="csv"></param>
        private void ParseAndSetCustomDivisions(string csv)
        {
            mDivisions.Clear();
            string[] values = csv.Split(',');
            foreach (string value in values)
            {
                decimal temp;
                // Parsing uses invariant culture, so '61.8' works in any locale, while '61,8' has
                // already been split by the comma into 61 and 8, giving 0.61 and 0.08.
                if (decimal.TryParse(value.Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, out temp))
                {
                    // Percent to fraction: 61.8 becomes 0.618, 100 becomes 1.
                    mDivisions.Add(temp / 100);
                }
            }
            // Sort the list and remove duplicates;

            mDivisions.Sort(
                delegate(decimal a, decimal b)
                {
                    // Ascending order; the duplicate pass below relies on equal values being
                    // adjacent.
                    return a.CompareTo(b);
                });

            // Walking backward keeps the indices valid after RemoveAt. Decimal equality ignores
            // scale, so '50, 0, 50.0' ends as 0 and 0.5.
            for (int i = mDivisions.Count - 2; i >= 0; --i)
            {
                // If an item in the array has the same value as the next item, remove the second one.
                if (mDivisions[i] == mDivisions[i + 1])
                {
                    mDivisions.RemoveAt(i + 1);
                }
            }
        }

        /// <summary>
        /// Moves a data point to the nearest bar in time and to that bar's High or Low, whichever
        /// is closer in value.
        /// </summary>
        private DataPoint SnapPoint(DataPoint pt)
        {
            DataLoadArgs loadArgs = Panel.Chart.DataLoadArgs;

            // Secondary-market objects take the secondary study's load arguments when that study
            // exists; otherwise the chart's own arguments apply.
            if (Market == StudyMarket.Secondary)
                if (Panel.SecondaryStudy != null)

                    loadArgs = Panel.SecondaryStudy.BarData.Args;

            BarDataSeries bars = Panel.Chart.GetBarData(Market, loadArgs);

            if (bars != null)
            {
                IBarDataPoint nearBar = bars.GetNearestBar(pt.Time);

                if (nearBar != null)
                {
                    // Ties go to Low: with High 105 and Low 95, value 100 is 5 from each and gives
                    // 95, while value 101 (4 against 6) gives 105.
                    double snappedVal = Math.Abs(nearBar.High - pt.Value) <
                        Math.Abs(pt.Value - nearBar.Low) ? nearBar.High : nearBar.Low;
                    return new DataPoint(nearBar.Time, snappedVal);
                }
            }

            // Without bar data or a nearest bar the point comes back unchanged.
            return pt;
        }

        /// <summary>
        /// Each case replaces only its own anchor, so dragging one anchor leaves the other two
        /// where they were.
        /// </summary>
        protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
        {
            // Ids come from OnPaint: 1, 2 and 3 for anchors A, B and C; the corner handles' id 4
            // falls through and moves nothing.
            int handleId = (int)handle.Id();

            switch (handleId)
            {
                case 1:
                    Points[0] = newpt;
                    // Everything is set. We're done.
                    break;
                case 2:
                    Points[1] = newpt;
                    // Everything is set. We're done.
                    break;
                case 3:
                    Points[2] = newpt;
                    // Everything is set. We're done.
                    break;
            }

        }
    }
}
