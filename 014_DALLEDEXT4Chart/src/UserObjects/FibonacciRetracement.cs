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
    /// Defines a fibonacci retracement object which draws fibonacci lines horizontally 
    /// between two anchor points
    /// </summary>
    [Configurable(
        "Fibonacci Retracement",
        "Draws Fibonacci Retracement lines on the chart.",
        Version = 1, 
        UserDefaults = true)]
    class FibonacciRetracement : UserObject, IConfigurable
    {
        private Color mLineColor = Color.Aqua;
        private int mLineThickness = 1;
        private bool mDisplayLabels = true;
        private bool mPercentLabels = true;
        private List<decimal> mDivisions = new List<decimal>();

        /// <summary>
        /// Constructor specially for loading object from text.
        /// </summary>
        public FibonacciRetracement() 
        { }

        /// <summary>
        /// Constructor with parameters.
        /// </summary>
        public FibonacciRetracement(
            ChartPanel chart,
            StudyMarket market,
            AnchorPoint startpt,
            AnchorPoint endpt,
            bool active)
            : base(chart, market, startpt, endpt, active ? new ObjectHandle(new Point(0, 0), 2) : null)
        {
            // Divisions are fractions. 0 is A's price and 1 is B's price.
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
            get { return "Fibonacci Retracement"; }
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
        /// Return true if you with to exclude a property. For example:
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
        /// of this object.
        /// </summary>
        public override ChartTool Type
        {
            get { return ChartTool.FibonacciRetracement; }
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
                    var linePen = new Pen(mLineColor, mLineThickness);
                    linePen.EndCap = LineCap.Round;
                    disposer.Add(linePen);

                    var font = new Font(Panel.Chart.Font.FontFamily, Panel.Chart.Font.Size, FontStyle.Regular);
                    disposer.Add(font);

                    var percentfont = new Font(Panel.Chart.Font.FontFamily, Panel.Chart.Font.Size - 1, FontStyle.Regular);
                    disposer.Add(percentfont);

                    var labelbrush = new SolidBrush(mLineColor);
                    disposer.Add(labelbrush);

                    var pstring = new StringFormat(StringFormat.GenericTypographic);
                    pstring.Trimming = StringTrimming.None;
                    pstring.Alignment = StringAlignment.Far;
                    pstring.LineAlignment = StringAlignment.Far;
                    pstring.FormatFlags |= StringFormatFlags.NoWrap;
                    disposer.Add(pstring);

                    Point ptA = GetAnchorPointPosition(Points[0]);

                    Point ptB = GetAnchorPointPosition(Points[1]);

                    List<Point> divbreakpoints = new List<Point>();

                    if (ptA.X < p.PlotRect.Right)
                    {
                        List<decimal> fibuniqdivs = new List<decimal>();
                        fibuniqdivs.AddRange(mDivisions);

                        foreach (var fibdiv in fibuniqdivs)
                        {
                            double ext = (double)fibdiv;
                            // For example, with A at 120 and B at 100, the 0.382 level is 120 - 20
                            // × 0.382 = 112.36.
                            double fibprice = Points[0].Value - (Points[0].Value - Points[1].Value) * ext;
                            fibprice = p.ValueScale.RoundToScale(fibprice);

                            float yPixel = (float)Math.Round(p.ValueScale.ValuePosition(fibprice), 0);

                            Point effapta = new Point(
                                ptA.X,
                                Convert.ToInt32(Math.Round(yPixel, MidpointRounding.AwayFromZero))
                                );

                            Point effptb = new Point(
                                Convert.ToInt32(Math.Round(p.PlotRect.Right, MidpointRounding.AwayFromZero)),
                                Convert.ToInt32(Math.Round(yPixel, MidpointRounding.AwayFromZero))
                                );

                            // The rounded segment is clipped only to test whether the level falls
                            // within the plot. The line that is drawn uses the unclipped float
                            // coordinates. Levels outside the plot are skipped entirely, along
                            // with their labels.
                            if (Geometry.ClipLineSegmentToRect(ref effapta, ref effptb, Rectangle.Round(p.PlotRect)))
                            {
                                p.Graphics.DrawLine(linePen, ptA.X, yPixel, p.PlotRect.Right, yPixel);
                                RegisterObjectRegion(new LineFRegion(ptA.X, yPixel, p.PlotRect.Right, yPixel));

                                // The 0 and 1 levels already have the A and B handles, so only
                                // levels in between get their own drag marker.
                                if (ext != 1 && ext != 0)
                                {
                                    divbreakpoints.Add(new Point(ptA.X, (int)Math.Round(yPixel, 0)));
                                }

                                if (mPercentLabels)
                                {
                                    pstring.Alignment = StringAlignment.Near;
                                    pstring.LineAlignment = StringAlignment.Far;
                                    string pctlabel = string.Format("{0:N1}%", ext * 100);
                                    // In the retracement, the percent labels are switched by
                                    // DisplayPercentLabels and the price labels by DisplayLabels,
                                    // so each can be turned off on its own.
                                    p.Graphics.DrawString(pctlabel, percentfont, labelbrush, ptA.X + percentfont.Height, yPixel - mLineThickness, pstring);
                                }

                                if (mDisplayLabels)
                                {
                                    string label = string.Format("{0}", Panel.Chart.GetFormattedPrice(Market, fibprice));
                                    var pricelabelAreas = DrawingUtil.DrawPriceLabel(
                                        p.Graphics,
                                        font,
                                        p.PlotRect,
                                        DrawingUtil.PriceLabelPosition.Right,
                                        yPixel,
                                        label,
                                        mLineColor);

                                    foreach (RectangleF r in pricelabelAreas)
                                        RegisterObjectRegion(new RectFRegion(r));
                                }
                            }
                        }
                    }

                    if (this.ObjectState == ObjectState.Selected ||
                        this.ObjectState == ObjectState.GroupSelected ||
                        this.ObjectState == ObjectState.Highlighted)
                    {
                        //
                        // Register handles so they can be selected.
                        //
                        for (int i = 0; i < divbreakpoints.Count; ++i)
                        {
                            // Division markers take ids starting at 3, in division order.
                            // OnMoveHandle treats any id above 2 as a marker, so they must stay
                            // clear of 1 and 2.
                            var pdiv = new ObjectHandle(divbreakpoints[i], Color.Yellow, 3 + i);
                            pdiv.PaintHandle(p.Graphics, ObjectState);
                            RegisterObjectHandle(pdiv);
                        }

                        IObjectHandle a = new ObjectHandle(ptA, 1);
                        IObjectHandle b = new ObjectHandle(ptB, 2);

                        a.PaintHandle(p.Graphics, this.ObjectState);
                        b.PaintHandle(p.Graphics, this.ObjectState);

                        RegisterObjectHandle(a);
                        RegisterObjectHandle(b);
                    }

                    // Register the corner handles

                    IObjectHandle cnrA = new ObjectHandle(
                        new Point((int)p.PlotRect.Right, Math.Max(ptA.Y, ptB.Y)),
                        -1);
                    IObjectHandle cnrB = new ObjectHandle(
                        new Point((int)p.PlotRect.Right, Math.Min(ptA.Y, ptB.Y)),
                        -1);
                    RegisterObjectHandle(cnrA);
                    RegisterObjectHandle(cnrB);
                }
            }
            catch (Exception ex)
            {
                Tracing.InfoTrace("FibonacciRetracement.PaintUserObject(), Render error. {0}", ex.ToString());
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

                // Before the first paint there are no handles, so the range is stretched to
                // DateTime.MaxValue. This keeps the object from being considered out of view.
                if (ObjectHandles.Length == 0)
                    return range.Expanded(DateTime.MaxValue);

                // Do not use points but rather the object handles. Object handles will
                // not actually be updated until while rendering. Since this is called
                // after rendering, it will not be a problem.

                foreach (ObjectHandle handle in ObjectHandles)
                {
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

                foreach (ObjectHandle handle in ObjectHandles)
                {
                    AnchorPoint apt = GetPositionAnchorPoint(handle.Position.X, handle.Position.Y, false, true);
                    range = range.Expanded(apt.Value);
                }

                return range;
            }
        }

        [PropertyConfig("Line Color", "The color to draw the lines.", 0)]
        [DefaultValue(typeof(Color), "Aqua")]
        [DefaultOverridable(true)]
        public Color LineColor
        {
            get { return mLineColor; }
            set
            {
                mLineColor = value;
            }
        }

        [PropertyConfig("Thickness", "The thickness of the lines.", 0, MinValue = 0, MaxValue = 7)]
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
                    divs.Add((div * 100).ToString(CultureInfo.InvariantCulture));
                }
                return string.Join(", ", divs.ToArray());
            }
            set
            {
                ParseAndSetCustomDivisions(value);
            }
        }

        [PropertyConfig("Display Labels", "Whether to display the price labels on the lines or not.", 0)]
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

        [PropertyConfig("Display %", "Whether to display the % values on the lines or not.", 0)]
        [DefaultValue(true)]
        [DefaultOverridable(true)]
        public bool DisplayPercentLabels
        {
            get
            {
                return mPercentLabels;
            }
            set
            {
                mPercentLabels = value;
            }
        }


        /// <summary>
        /// Parse and set the custom divisions.
        /// </summary>
        /// <param name="csv"></param>
        private void ParseAndSetCustomDivisions(string csv)
        {
            // The previous divisions are cleared first. An input with nothing parseable leaves the
            // list empty, and then no levels are drawn.
            mDivisions.Clear();
            string[] values = csv.Split(',');
            foreach (string value in values)
            {
                decimal temp;
                if (decimal.TryParse(value.Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, out temp))
                {
                    mDivisions.Add(temp / 100);
                }
            }
            // Sort the list and remove duplicates;

            mDivisions.Sort(
                delegate(decimal a, decimal b)
                {
                    return a.CompareTo(b);
                });

            // Walking backward after the sort means neighbouring duplicates can be removed without
            // skipping any entry.
            for (int i = mDivisions.Count - 2; i >= 0; --i)
            {
                // If an item in the array has the same value as the next item, remove the second one.
                if (mDivisions[i] == mDivisions[i + 1])
                {
                    mDivisions.RemoveAt(i + 1);
                }
            }
        }

        protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
        {
            int handleId = (int)handle.Id();

            switch (handleId)
            {
                case 1:
                    // Force pt 2 to be on the same offset as P1.
                    Points[0] = newpt;                                                   
                    // Point B takes A's offset and keeps its own time and value, so both ends stay
                    // tied to one offset when A moves.
                    Points[1] = new AnchorPoint(Points[1].Time, newpt.Offset, Points[1].Value);
                    // Everything is set. We're done.
                    break;
                case 2:
                    // Force pt 1 to be on the same offset as P2.
                    Points[0] = new AnchorPoint(newpt.Time, newpt.Offset, Points[0].Value);
                    Points[1] = newpt;
                    // Everything is set. We're done.
                    break;
                default:
                    if (handleId > 2)
                    {
                        // This is a division marker.
                        // Force pt 1 to be on the same offset as P2.
                        // Force pt 2 to be on the same offset as P1.
                        Points[0] = new AnchorPoint(newpt.Time, newpt.Offset, Points[0].Value);
                        Points[1] = new AnchorPoint(newpt.Time, newpt.Offset, Points[1].Value);
                        // Everything is set. We're done.
                        break;
                    }
                    break;
            }
        }
    }
}
