/*
 * Draws a Gann fan from one anchor point: a 1x1 line plus pairs of steeper and shallower lines
 * whose slopes differ from the 1x1 by factors of 2, 4 and 8. Within each pair the resistance and
 * support dash styles are swapped according to the fan direction. OnPaint first picks a per-step
 * pixel offset (deltax, deltay). In Relative mode it is the screen distance between the two
 * anchors; in True mode ComputeTrueExtPoint derives it from ten bar intervals and ten price ticks
 * and overwrites the second anchor with the resulting point. Each line or pair is drawn and
 * registered as a hit region only when its origin lies in the plot area or its bounding box meets
 * it, and the handles registered while selected drive OnMoveHandle and widen TimeRange.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.ComponentModel;
using System.Linq;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.UserObjects
{
    /// <summary>
    /// The name and description shown for this tool's settings; the PropertyConfig properties below
    /// are its configurable fields.
    /// </summary>
    [Configurable("Gann Angles", "Draws Gann Angles on the chart.", UserDefaults=true)]
    class GannAngles : UserObject, IConfigurable
    {
        /// <summary>Whether this drawing tools computes extension based on 1 angle.</summary>
        public enum SquaringType
        {
            /// <summary>
            /// The fan step is the on-screen offset between the two anchor points, and the user can
            /// drag the second point.
            /// </summary>
            Relative,
            /// <summary>
            /// The step is fixed at ten bar intervals by ten price ticks from the first anchor, and
            /// the second anchor is recomputed on every paint.
            /// </summary>
            True
        }

        /// <summary>
        /// Chooses how OnPaint derives the per-step offset; see SquaringType.
        /// </summary>
        private SquaringType mSquaring = SquaringType.Relative;
        /// <summary>
        /// When set, the 1x1 line's end comes from ExtendLineRight against the plot rectangle
        /// instead of stopping at the second point.
        /// </summary>
        private bool mExtendLine1      = true;
        /// <summary>
        /// Pen width for every line in the fan.
        /// </summary>
        private int mLineWidth         = 1;
        /// <summary>
        /// In an Up fan the steeper line of each pair uses the resistance style and the shallower
        /// line this support style; any other direction swaps them.
        /// </summary>
        private LineStyle mSupportLineStyle = LineStyle.Dash;
        private LineStyle mResistanceLineStyle = LineStyle.Solid;
        /// <summary>
        /// Colour of the 1x1 line, whose pen gets no dash style.
        /// </summary>
        private Color mLineColor1      = Color.Black;
        private Color mLineColor2      = Color.Red;
        private Color mLineColor4      = Color.Purple;
        private Color mLineColor8      = Color.Green;
        private bool mHighlights       = true;

        /// <summary>
        /// Unknown behaves like Down in the pen choice, but it never reaches drawing because a
        /// failed ComputeTrueExtPoint stops OnPaint first.
        /// </summary>
        private enum FanDirection { Unknown, Up, Down}

        /// <summary>Required for serialization</summary>
        public GannAngles() : base() { }

        /// <summary>
        /// Keeps only the first two of the given points, so the array must hold at least two; when
        /// active, a handle with id 2 at the origin goes to the base constructor, otherwise null.
        /// </summary>
        public GannAngles(ChartPanel chart, StudyMarket market, AnchorPoint[] points,
                          bool active) : base(chart, market, 
                            new AnchorPoint[] { points[0], points[1] }, 
                            active ? new ObjectHandle(new Point(0, 0), 2) : null) { }

        /// <summary>The name of this Drawing Tool</summary>
        public string ObjectName { get { return "Gann Angles"; } }
        
        /// <summary>A unique identifier for this drawing tool.</summary>
        public string ObjectId { get { return this.Guid.ToString(); } }

        /// <summary>
        /// Category, FilterProperty and IsEnabled give fixed answers for IConfigurable.
        /// </summary>
        public string Category { get { return "UserObject"; } }

        public bool FilterProperty(string propertyname)
        {
            // No property is hidden from configuration.
            return false;
        }

        public bool IsEnabled(string propertyname)
        {
            // Every property stays editable.
            return true;
        }

        /// <summary>The type of this Drawing Tool.</summary>
        public override ChartTool Type { get { return ChartTool.GannAngles; } }

        /// <summary>Draws the tool.</summary>
        protected override void OnPaint(PaintArgs p) 
        {
            // Nothing can be scaled or drawn without a panel.
            if (this.Panel == null) return;
            int deltax  = 0;
            int deltay  = 0;
            FanDirection fandir = FanDirection.Unknown;
            if (this.mSquaring == SquaringType.Relative)
            {
                // A first anchor with a higher value than the second gives a Down fan; equal
                // values count as Up.
                fandir = this.Points[0].Value > this.Points[1].Value ? FanDirection.Down : FanDirection.Up;

                // Both anchors become rounded pixel positions, so the step is whole pixels; e.g.
                // anchors at (100,200) and (130,185) give deltax 30 and deltay -15.
                int px1 = (int)Math.Round(p.TimeScale.GetTimePosition(this.Points[0].Time), 0);
                int px2 = (int)Math.Round(p.TimeScale.GetTimePosition(this.Points[1].Time), 0);
                int py1 = (int)Math.Round(p.ValueScale.ValuePosition(this.Points[0].Value), 0);
                int py2 = (int)Math.Round(p.ValueScale.ValuePosition(this.Points[1].Value), 0);

                deltax  = (px2 - px1);
                deltay  = (py2 - py1);
            }
            else
            {
                AnchorPoint hnng;
                // True mode ignores the stored second point: the helper returns the step, the
                // direction and a new anchor one step from the first, which replaces Points[1] so
                // later handles and regions use it.
                hnng = ComputeTrueExtPoint(this.Points[0], out deltax, out deltay, out fandir);
                // A null result (no panel, no bar data, or the first anchor not on a bar's exact
                // time) skips painting entirely.
                if (hnng != null)
                    this.Points[1] = hnng;
                else return;
            }

            // Every pen created below is added here, so all are disposed when painting ends.
            using (DisposableCollection resources = new DisposableCollection())
            {
                // The first anchor's pixel position is the origin of every line in the fan.
                int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(this.Points[0].Time), 0);
                int y1 = (int)Math.Round(p.ValueScale.ValuePosition(this.Points[0].Value), 0);

                // Seeded with Point.Empty; the handle code treats an empty point, which is (0,0),
                // as absent.
                Point pt_start = Point.Empty;
                Point pt_sl1   = Point.Empty;
                Point pt_ext1  = Point.Empty;

                // Draw Support Line
                Pen pen = new Pen(mLineColor1, mLineWidth);
                pen.EndCap = LineCap.Round;
                resources.Add(pen);

                // The 1x1 line runs from the origin through the origin plus one step, which in
                // Relative mode is the second anchor.
                int x2 = x1 + deltax;
                int y2 = y1 + deltay;
                pt_start = new Point(x1, y1);
                pt_sl1   = new Point(x2, y2);
                
                // ep is the visible end of the 1x1 line; pt_ext1 keeps it for the third handle.
                Point ep = (mExtendLine1 ? ExtendLineRight(pt_start, pt_sl1, p.PlotRect) : pt_sl1);
                pt_ext1  = new Point(ep.X, ep.Y);

                // Normalised bounding box of the 1x1 segment: left and top are the smaller
                // coordinates and the size is the absolute difference, so lines in any direction
                // work.
                Rectangle checkrect = new Rectangle((ep.X - pt_start.X)>0 ? pt_start.X : ep.X, 
                                                    (ep.Y - pt_start.Y)>0 ? pt_start.Y : ep.Y,
                                                    Math.Abs(ep.X - pt_start.X),
                                                    Math.Abs(ep.Y - pt_start.Y));
                // Drawn if the origin is inside the plot area or the line's box overlaps it, so a
                // fan whose origin has scrolled out of view still shows lines crossing the view.
                if (p.PlotRect.Contains(new PointF(x1, y1)) || p.PlotRect.IntersectsWith(checkrect))
                {
                    p.Graphics.DrawLine(pen, new PointF(x1, y1), ep);
                    // Two hit regions, origin to end and second point to end, make clicks along
                    // the 1x1 line select the tool.
                    this.RegisterObjectRegion(new LineFRegion(new PointF(x1, y1), ep));
                    this.RegisterObjectRegion(new LineFRegion(new PointF(x2, y2), ep));
                }
                
                // Draw Fan Lines
                int ndeltax = 2;
                // The 2x pair uses colour 2, with two pens that differ only in dash style.
                Pen p1 = new Pen(mLineColor2, mLineWidth);
                p1.EndCap = LineCap.Round;
                p1.DashStyle = Enums.ConvertLineStyleToDashStyle(mResistanceLineStyle); // resistance / down
                resources.Add(p1);

                Pen p2 = new Pen(mLineColor2, mLineWidth);
                p2.EndCap = LineCap.Round;
                p2.DashStyle = Enums.ConvertLineStyleToDashStyle(mSupportLineStyle); // support / up
                resources.Add(p2);
                //Support Lines
                x2 = x1 + deltax;
                // For factor 2 the steep target is (x1+deltax, y1+2*deltay) and the shallow one
                // (x1+2*deltax, y1+deltay); with deltax 30 and deltay -15 that is (x1+30, y1-30)
                // and (x1+60, y1-15), twice and half the 1x1 slope.
                int endpx  = x1 + ndeltax * deltax;
                int endpy  = y1 + ndeltax * deltay;
                int y2b    = y1 + deltay;

                // Both targets go through ExtendLineRight with the plot rectangle; start1 is the
                // steep line's end and end1 the shallow line's end.
                PointF start1 = (PointF)ExtendLineRight(new Point(x1, y1), new Point(x2, endpy), p.PlotRect);
                PointF end1   = (PointF)ExtendLineRight(new Point(x1, y1), new Point(endpx, y2b), p.PlotRect);

                // Bounding boxes built like checkrect, one per line of the pair.
                Rectangle checkrect1 = new Rectangle((int)start1.X - pt_start.X>0 ? pt_start.X : (int)start1.X,
                                                     (int)start1.Y - pt_start.Y>0 ? pt_start.Y : (int)start1.Y,
                                                     Math.Abs((int)start1.X - pt_start.X),
                                                     Math.Abs((int)start1.Y - pt_start.Y));

                Rectangle checkrect11 = new Rectangle((int)end1.X - pt_start.X>0 ? pt_start.X : (int)end1.X,
                                                     (int)end1.Y - pt_start.Y>0 ? pt_start.Y : (int)end1.Y,
                                                     Math.Abs((int)end1.X - pt_start.X),
                                                     Math.Abs((int)end1.Y - pt_start.Y));
                // The pair is drawn and registered together when the origin is visible or either
                // line's box meets the plot area.
                if (p.PlotRect.Contains(new PointF(x1, y1)) || p.PlotRect.IntersectsWith(checkrect1) || p.PlotRect.IntersectsWith(checkrect11))
                {
                    // In an Up fan the steep line gets the resistance pen and the shallow line the
                    // support pen; otherwise they are swapped.
                    p.Graphics.DrawLine(fandir == FanDirection.Up ? p1 : p2, new PointF(x1, y1), start1);
                    p.Graphics.DrawLine(fandir == FanDirection.Up ? p2 : p1, new PointF(x1, y1), end1);
                    this.RegisterObjectRegion(new LineFRegion(new PointF(x1, y1), start1));
                    this.RegisterObjectRegion(new LineFRegion(new PointF(x1, y1), end1));
                }

                // The 4x pair repeats the same steps with factor 4 and colour 4: steep target
                // (x1+deltax, y1+4*deltay), shallow target (x1+4*deltax, y1+deltay).
                int ndeltax1 = 4;
                Pen p3 = new Pen(mLineColor4, mLineWidth);
                p3.EndCap = LineCap.Round;
                p3.DashStyle = Enums.ConvertLineStyleToDashStyle(mResistanceLineStyle); // resistance / down
                resources.Add(p3);

                Pen p4 = new Pen(mLineColor4, mLineWidth);
                p4.EndCap = LineCap.Round;
                p4.DashStyle = Enums.ConvertLineStyleToDashStyle(mSupportLineStyle); // support / up
                resources.Add(p4);
                //Support Lines
                x2 = x1 + deltax;
                endpx  = x1 + ndeltax1 * deltax;
                endpy  = y1 + ndeltax1 * deltay;
                y2b    = y1 + deltay;

                PointF start2 = (PointF)ExtendLineRight(new Point(x1, y1), new Point(x2, endpy), p.PlotRect);
                PointF end2   = (PointF)ExtendLineRight(new Point(x1, y1), new Point(endpx, y2b), p.PlotRect);

                Rectangle checkrect2 = new Rectangle((int)start2.X - pt_start.X>0 ? pt_start.X : (int)start2.X,
                                                     (int)start2.Y - pt_start.Y>0 ? pt_start.Y : (int)start2.Y,
                                                     Math.Abs((int)start2.X - pt_start.X),
                                                     Math.Abs((int)start2.Y - pt_start.Y));

                Rectangle checkrect22 = new Rectangle((int)end2.X - pt_start.X>0 ? pt_start.X : (int)end2.X,
                                                      (int)end2.Y - pt_start.Y>0 ? pt_start.Y : (int)end2.Y,
                                                      Math.Abs((int)end2.X - pt_start.X),
                                                      Math.Abs((int)end2.Y - pt_start.Y));
                if (p.PlotRect.Contains(new PointF(x1, y1)) || p.PlotRect.IntersectsWith(checkrect2) || p.PlotRect.IntersectsWith(checkrect22))
                {
                    p.Graphics.DrawLine(fandir == FanDirection.Up ? p3 : p4, new PointF(x1, y1), start2);
                    p.Graphics.DrawLine(fandir == FanDirection.Up ? p4 : p3, new PointF(x1, y1), end2);
                    this.RegisterObjectRegion(new LineFRegion(new PointF(x1, y1), start2));
                    this.RegisterObjectRegion(new LineFRegion(new PointF(x1, y1), end2));
                }

                // The 8x pair repeats the same steps with factor 8 and colour 8.
                int ndeltax2 = 8;
                Pen p5 = new Pen(mLineColor8, mLineWidth);
                p5.EndCap = LineCap.Round;
                p5.DashStyle = Enums.ConvertLineStyleToDashStyle(mResistanceLineStyle); // resistance / down
                resources.Add(p5);

                Pen p6 = new Pen(mLineColor8, mLineWidth);
                p6.EndCap = LineCap.Round;
                p6.DashStyle = Enums.ConvertLineStyleToDashStyle(mSupportLineStyle); // support / up
                resources.Add(p6);
                //Support Lines
                x2 = x1 + deltax;
                endpx  = x1 + ndeltax2 * deltax;
                endpy  = y1 + ndeltax2 * deltay;
                y2b    = y1 + deltay;

                PointF start3 = (PointF)ExtendLineRight(new Point(x1, y1), new Point(x2, endpy), p.PlotRect);
                PointF end3   = (PointF)ExtendLineRight(new Point(x1, y1), new Point(endpx, y2b), p.PlotRect);

                Rectangle checkrect3 = new Rectangle((int)start3.X - pt_start.X>0 ? pt_start.X : (int)start3.X,
                                                     (int)start3.Y - pt_start.Y>0 ? pt_start.Y : (int)start3.Y,
                                                     Math.Abs((int)start3.X - pt_start.X),
                                                     Math.Abs((int)start3.Y - pt_start.Y));

                Rectangle checkrect33 = new Rectangle((int)end3.X - pt_start.X>0 ? pt_start.X : (int)end3.X,
                                                      (int)end3.Y - pt_start.Y>0 ? pt_start.Y : (int)end3.Y,
                                                      Math.Abs((int)end3.X - pt_start.X),
                                                      Math.Abs((int)end3.Y - pt_start.Y));

                if (p.PlotRect.Contains(new PointF(x1, y1)) || p.PlotRect.IntersectsWith(checkrect3) || p.PlotRect.IntersectsWith(checkrect33))
                {
                    p.Graphics.DrawLine(fandir == FanDirection.Up ? p5 : p6, new PointF(x1, y1), start3);
                    p.Graphics.DrawLine(fandir == FanDirection.Up ? p6 : p5, new PointF(x1, y1), end3);
                    this.RegisterObjectRegion(new LineFRegion(new PointF(x1, y1), start3));
                    this.RegisterObjectRegion(new LineFRegion(new PointF(x1, y1), end3));
                }
                
                // Edges
                if (this.ObjectState == ObjectState.Selected ||
                    this.ObjectState == ObjectState.GroupSelected ||
                    this.ObjectState == ObjectState.Highlighted)
                {
                    // Handle 1 marks the origin and drags the first anchor; it is skipped when the
                    // origin sits exactly at (0,0), which equals Point.Empty.
                    if (!pt_start.IsEmpty)
                    {
                        IObjectHandle h1 = new ObjectHandle(pt_start, 1);
                        h1.PaintHandle(p.Graphics, this.ObjectState);
                        this.RegisterObjectHandle(h1);
                    }
                    // Handle 2 exists only in Relative mode, because True mode overwrites the
                    // second anchor on every paint.
                    if (!pt_sl1.IsEmpty && this.mSquaring == SquaringType.Relative)
                    {
                        IObjectHandle h2 = new ObjectHandle(pt_sl1, 2);
                        h2.PaintHandle(p.Graphics, this.ObjectState);
                        this.RegisterObjectHandle(h2);
                    }
                    // Handle 3 at the 1x1 line's visible end is registered but not painted, and
                    // OnMoveHandle moves no point for id 3.
                    IObjectHandle h11 = new ObjectHandle(pt_ext1, 3);
                    this.RegisterObjectHandle(h11);
                }
            }
        }

        protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
        {
            // Ids match those registered in OnPaint: 1 moves the first anchor, 2 the second, and
            // any other id, such as 3, changes nothing.
            int hid = (int)handle.Id();
            switch (hid)
            {
                case 1:
                    this.Points[0] = newpt;
                    break;
                case 2:
                    this.Points[1] = newpt;
                    break;
            }
        }

        /// <summary>The range in time that this tool occupies.</summary>
        public override TimeRange TimeRange
        {
            get
            {
                // Starts from the base range and widens it by the time of each handle.
                TimeRange tr = base.TimeRange;
                // With no handles the tool claims the whole time axis, DateTime.MinValue to
                // DateTime.MaxValue.
                if (ObjectHandles.Length == 0)
                    return new TimeRange(DateTime.MinValue, DateTime.MaxValue);

                foreach (ObjectHandle h in ObjectHandles)
                {
                    // Each handle's pixel position is turned back into an anchor and then a time,
                    // so a handle at the extended 1x1 end can widen the range past both anchors.
                    AnchorPoint pt = this.GetPositionAnchorPoint(h.Position.X, h.Position.Y, false, true);
                    DateTime ttime = this.GetAnchorPointTime(pt);
                    tr = tr.Expanded(ttime);
                }
                
                return tr;
            }
        }

        /// <summary>
        /// Switches OnPaint between the two ways of deriving the fan step.
        /// </summary>
        [PropertyConfig("Squaring Mode", "How the squaring is computed.")]
        [DefaultValue(SquaringType.Relative)]
        [DefaultOverridable(true)]
        public SquaringType Squaring
        {
            get { return this.mSquaring;  }
            set { this.mSquaring = value; }
        }

        /// <summary>
        /// Shown only at developer user level; when false the 1x1 line stops at the second point.
        /// </summary>
        [PropertyConfig("Extend 1x1 Line", "Extend the 1x1 line.")]
        [UserLevel(ConfigUserLevel.Developer)]
        [DefaultValue(true)]
        [DefaultOverridable(true)]
        public bool ExtendLine1
        {
            get { return this.mExtendLine1;  }
            set { this.mExtendLine1 = value; }
        }

        /// <summary>
        /// Used as the width of every pen; the setter stores any value unchanged.
        /// </summary>
        [PropertyConfig("Line Thickness", "Thickness of the lines.")]
        [DefaultValue(1)]
        [DefaultOverridable(true)]
        public int LineThickness
        {
            get { return this.mLineWidth;  }
            set { this.mLineWidth = value; }
        }

        [PropertyConfig("Support Line Style", "Style of the support lines.")]
        [DefaultValue(LineStyle.Dash)]
        [DefaultOverridable(true)]
        public LineStyle SupportLineStyle
        {
            get { return this.mSupportLineStyle; }
            set { this.mSupportLineStyle=value;  }
        }

        [PropertyConfig("Resistance Line Style", "Style of the resistance lines.")]
        [DefaultValue(LineStyle.Solid)]
        [DefaultOverridable(true)]
        public LineStyle ResistanceLineStyle
        {
            get { return this.mResistanceLineStyle; }
            set { this.mResistanceLineStyle=value;  }
        }

        [PropertyConfig("1x1 Line Color", "Color of the 1x1 line.")]
        [DefaultValue(typeof(Color), "Black")]
        [DefaultOverridable(true)]
        public Color LineColor1
        {
            get { return this.mLineColor1; }
            set { this.mLineColor1 = value; }
        }

        [PropertyConfig("1x2/2x1 Line Color", "Color of the 1x2/2x1 lines.")]
        [DefaultValue(typeof(Color), "Red")]
        [DefaultOverridable(true)]
        public Color LineColor2
        {
            get { return this.mLineColor2; }
            set { this.mLineColor2 = value; }
        }

        [PropertyConfig("1x4/4x1 Line Color", "Color of the 1x4/4x1 lines.")]
        [DefaultValue(typeof(Color), "Purple")]
        [DefaultOverridable(true)]
        public Color LineColor4
        {
            get { return this.mLineColor4; }
            set { this.mLineColor4 = value; }
        }

        [PropertyConfig("1x8/8x1 Line Color", "Color of the 1x8/8x1 lines.")]
        [DefaultValue(typeof(Color), "Green")]
        [DefaultOverridable(true)]
        public Color LineColor8
        {
            get { return this.mLineColor8; }
            set { this.mLineColor8 = value; }
        }

        [PropertyConfig("Highlight Areas", "Whether to paint highlights or not.")]
        [DefaultValue(true)]
        [DefaultOverridable(true)]
        public bool PaintHighlights
        {
            get { return this.mHighlights;  }
            set { this.mHighlights = value; }
        }
        
        /// <summary>Compute the true extension point</summary>
        private AnchorPoint ComputeTrueExtPoint(AnchorPoint p1, 
                                                out int deltax, out int deltay,
                                                out FanDirection fandir)
        {
            // The out parameters get neutral values first because every early return must still
            // assign them.
            deltax = 0;
            deltay = 0;
            fandir = FanDirection.Unknown;

            if (this.Panel == null) return null;
            // Bars come from the chart's load arguments, or from the secondary study's own
            // arguments when the tool is on the secondary market and that study exists.
            DataLoadArgs args = this.Panel.Chart.DataLoadArgs;
            if (this.Market == StudyMarket.Secondary && this.Panel.SecondaryStudy != null)
            {
                args = this.Panel.SecondaryStudy.BarData.Args;
            }
            BarDataSeries bds = this.Panel.Chart.GetBarData(this.Market, args);
            if (bds == null || bds.Count == 0) return null;

            DateTime ft = this.GetAnchorPointTime(p1);
            // The anchor must sit on a bar's exact time; if the nearest bar has another time, no
            // point is produced.
            IBarDataPoint src = bds.GetNearestBar(ft);
            if (src == null || src.Time != ft) return null;
            
            // The direction comes from where the anchor sits on its bar: on the High the fan opens
            // Down, on the Low it opens Up.
            if (p1.Value == src.High)
            {
                fandir = FanDirection.Down;
            }
            else if (p1.Value == src.Low)
            {
                fandir = FanDirection.Up;
            }
            else 
            {
                // Otherwise the nearer extreme wins; e.g. High 105, Low 100, value 103 gives
                // distances 2 and 3, so Down. A tie goes to Up.
                if (Math.Abs(p1.Value - src.High) < Math.Abs(p1.Value - src.Low))
                {
                    fandir = FanDirection.Down;
                }
                else
                {
                    fandir = FanDirection.Up;
                }
            }

            // Compute the delta's            
            TimeScale ts    = this.Chart.GetTimeScale();
            // The horizontal step is ten bar intervals in pixels, rounded away from zero; e.g.
            // IntervalSize 6.25 gives 62.5 and then 63.
            deltax          = (int)Math.Round((ts.IntervalSize*10), 0, MidpointRounding.AwayFromZero);
            IValueScale vs  = this.Panel.ValueScale;
            int p1val_in_px = (int)Math.Round(vs.ValuePosition(p1.Value), 0, MidpointRounding.AwayFromZero);
            // The vertical step is the pixel span of ten minimum price increments above the
            // anchor; e.g. increment 0.25 measures from value to value+2.5.
            int newvalpx    = (int)Math.Round(vs.ValuePosition((p1.Value + 10*Convert.ToDouble(bds.Market.MinPriceIncrement))), 0, MidpointRounding.AwayFromZero);

            // The span is made positive, kept positive for a Down fan and negated for Up, matching
            // the direction chosen above.
            deltay = Math.Abs(newvalpx - p1val_in_px);
            deltay = fandir == FanDirection.Down ? deltay : -1 * deltay;
            
            // Construct the point at the new location
            Point p1pos     = this.GetAnchorPointPosition(p1);
            // The new anchor is the screen point one step from the first anchor, converted back to
            // time and value; OnPaint stores it as Points[1].
            AnchorPoint ap1 = this.GetPositionAnchorPoint(p1pos.X + deltax, p1pos.Y + deltay, false, false);

            return ap1;
        }

    }
}
