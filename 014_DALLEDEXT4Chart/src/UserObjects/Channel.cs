/*
 * Draws a price channel as two parallel lines: a base line between two anchor points and a second
 * line whose values are the base values plus the price offset in mPriceDelta. The constructor sets
 * that offset so the second line starts 20 pixels from the first on screen. OnPaint turns both
 * lines into screen points, draws them and, when the channel is selected or highlighted, six
 * handles; it also registers hit regions and can extend both lines to the right. OnMoveHandle
 * switches on the handle id to move one end, reset the offset, or shift the base line. The anchor
 * points and mPriceDelta are the state shared by painting and handle moves.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.ComponentModel;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.Util;

namespace DALLEDEX.T4Chart.UserObjects
{
    /// <summary>
    /// The Channel object draws a price channel on the grid.
    /// </summary>
    [ConfigurableAttribute("Channel", "Draws a price channel on the grid.", UserDefaults = true)]
    class Channel : UserObject, IConfigurable
    {
        private bool mExtendLines = false;
        private Color mTopLineColor = Color.Black;
        private Color mBottomLineColor = Color.Red;
        private int mLineThickness = 1;
        /// <summary>
        /// Price distance added to each base anchor's value to place the second line; the
        /// constructor replaces this initial value, and the sign follows whatever the value scale
        /// returns.
        /// </summary>
        private double mPriceDelta = 100;

        /// <summary>
        /// Construct a new Channel object from the specified starting
        /// and ending anchor points.
        /// </summary>
        /// <param name="panel">The panel this channel is drawn on.</param>
        /// <param name="market">The market this channel is drawn for.</param>
        /// <param name="startpt">The beginning anchor point of the Channel.</param>
        /// <param name="endpt">The ending anchor point of the Channel.</param>
        /// <param name="active">Whether the channel is created with an active handle.</param>
        public Channel(ChartPanel panel, StudyMarket market, AnchorPoint startpt, AnchorPoint endpt, bool active)
            : base(panel, market, startpt, endpt, active ? new ObjectHandle(new Point(0, 0), 2) : null)
        {
            // The start anchor is converted to screen space, moved 20 pixels up and converted back
            // to a price, so the first channel width depends on the current zoom of the value
            // scale rather than on the market's price units.
            Point p = this.GetAnchorPointPosition(startpt);
            float y = p.Y - 20.0F;
            double yval = panel.ValueScale.PositionValue(y, true);
            // The offset is the price at that shifted position minus the start price, e.g. 1510.0
            // - 1500.0 gives a delta of 10.0.
            mPriceDelta = yval - startpt.Value;
        }

        #region ISerialize Members

        /// <summary>
        /// Returns 'Channel' as an explicit name for this object.
        /// </summary>
        public string ObjectName { get { return "Channel"; } }

        /// <summary>
        /// Returns a unique guid for this object.
        /// </summary>
        string IConfigurable.ObjectId { get { return this.Guid.ToString(); } }

        public string Category { get { return "UserObject"; } }

        /// <summary>
        /// Every configurable property is listed and enabled for this object.
        /// </summary>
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
        /// Returns this type of object: <see cref="ChartTool.Channel"/>.
        /// </summary>
        public override ChartTool Type { get { return ChartTool.Channel; } }

        /// <summary>
        /// Draw this object using the specified paint arguments.
        /// </summary>
        /// <param name="p">The graphics and scales to paint with.</param>
        protected override void OnPaint(PaintArgs p)
        {
            // draw the line itself
            //
            using (DisposableCollection disposables = new DisposableCollection())
            {
                Pen outlinepen1 = new Pen(mTopLineColor);
                Pen outlinepen2 = new Pen(mBottomLineColor);
                outlinepen1.Width = mLineThickness;
                outlinepen2.Width = mLineThickness;
                // The pens go into the DisposableCollection so they are disposed when the using
                // block ends, including after the extension branch changes their dash style.
                disposables.Add(outlinepen1);
                disposables.Add(outlinepen2);

                Point startpos = this.GetAnchorPointPosition(Points[0]);
                Point endpos = this.GetAnchorPointPosition(Points[1]);

                // The second line keeps the base anchors' times and offsets and only adds
                // mPriceDelta to their values, so the two lines stay parallel in price over time.
                AnchorPoint apoint1 = new AnchorPoint(this.Points[0].Time, this.Points[0].Offset, this.Points[0].Value + mPriceDelta);
                AnchorPoint apoint2 = new AnchorPoint(this.Points[1].Time, this.Points[1].Offset, this.Points[1].Value + mPriceDelta);

                Point startpos2 = this.GetAnchorPointPosition(apoint1);
                Point endpos2 = this.GetAnchorPointPosition(apoint2);

                // get the middle handle value points
                //
                Point midpos = new Point((startpos.X + endpos.X) / 2, (startpos.Y + endpos.Y) / 2);
                // Midpoints of both lines place the yellow handles and dotted ticks; integer
                // division truncates, e.g. X values 101 and 204 give 152.
                Point midpos2 = new Point((startpos2.X + endpos2.X) / 2, (startpos2.Y + endpos2.Y) / 2);

                // draw the first line on top
                //
                if (startpos.Y < startpos2.Y)
                {
                    // A smaller start Y means the base line is higher on screen, so it takes the
                    // top color; with startpos.Y 100 and startpos2.Y 120 the base line is drawn
                    // black and the second red. Colors follow screen position, not which line is
                    // the base.
                    p.Graphics.DrawLine(outlinepen1, startpos, endpos);
                    p.Graphics.DrawLine(outlinepen2, startpos2, endpos2);
                }
                else
                {
                    p.Graphics.DrawLine(outlinepen2, startpos, endpos);
                    p.Graphics.DrawLine(outlinepen1, startpos2, endpos2);
                }

                // draw the anchor handles if the necessary...
                //
                if (this.ObjectState == ObjectState.Selected || this.ObjectState == ObjectState.GroupSelected || this.ObjectState == ObjectState.Highlighted)
                {
                    // Short dotted vertical ticks, 12 pixels above and below each midpoint, mark
                    // where the midpoint handles are.
                    Pen centerpen = new Pen(Color.SteelBlue);
                    centerpen.DashStyle = DashStyle.Dot;
                    disposables.Add(centerpen);
                    p.Graphics.DrawLine(centerpen, midpos.X, midpos.Y - 12, midpos.X, midpos.Y + 12);
                    p.Graphics.DrawLine(centerpen, midpos2.X, midpos2.Y - 12, midpos2.X, midpos2.Y + 12);

                    // Ids 1 and 2 are the base line ends, 3 and 4 the second line ends, and 5 and
                    // 6 the base and second midpoints; OnMoveHandle depends on these ids.
                    IObjectHandle endhandle1 = new ObjectHandle(startpos, 1);
                    IObjectHandle endhandle2 = new ObjectHandle(endpos, 2);
                    IObjectHandle endhandle3 = new ObjectHandle(startpos2, 3);
                    IObjectHandle endhandle4 = new ObjectHandle(endpos2, 4);
                    IObjectHandle endhandle5 = new ObjectHandle(midpos, Color.Yellow, 5);
                    IObjectHandle endhandle6 = new ObjectHandle(midpos2, Color.Yellow, 6);

                    endhandle1.PaintHandle(p.Graphics, this.ObjectState);
                    endhandle2.PaintHandle(p.Graphics, this.ObjectState);
                    endhandle3.PaintHandle(p.Graphics, this.ObjectState);
                    endhandle4.PaintHandle(p.Graphics, this.ObjectState);
                    endhandle5.PaintHandle(p.Graphics, this.ObjectState);
                    endhandle6.PaintHandle(p.Graphics, this.ObjectState);

                    this.RegisterObjectHandle(endhandle5);
                    this.RegisterObjectHandle(endhandle6);
                    this.RegisterObjectHandle(endhandle3);
                    this.RegisterObjectHandle(endhandle4);
                    this.RegisterObjectHandle(endhandle1);
                    this.RegisterObjectHandle(endhandle2);
                }

                // record the visible regions, if needed
                //
                this.RegisterObjectRegion(new LineRegion(startpos, endpos));
                // Both segments are registered so the channel can be hit on either line.
                this.RegisterObjectRegion(new LineRegion(startpos2, endpos2));

                if (this.mExtendLines)
                {
                    // draw lines
                    //
                    if (startpos.X > endpos.X)
                    {
                        // Swaps the ends of both lines together so each runs left to right before
                        // extending, and startpos still pairs with startpos2 in the color test
                        // below.
                        Point p1 = startpos;
                        startpos = endpos;
                        endpos = p1;

                        p1 = startpos2;
                        startpos2 = endpos2;
                        endpos2 = p1;
                    }

                    // Extensions are drawn dotted; the pens are disposed at the end of this paint,
                    // so the style is not carried to the next one.
                    outlinepen1.DashStyle = DashStyle.Dot;
                    outlinepen2.DashStyle = DashStyle.Dot;

                    // Each line is extended to the right using the plot rectangle; the extra
                    // segment runs from the line's right end to the returned point.
                    Point rp1 = this.ExtendLineRight(startpos, endpos, p.PlotRect);
                    Point rp2 = this.ExtendLineRight(startpos2, endpos2, p.PlotRect);

                    // draw first line on top
                    //
                    p.Graphics.DrawLine(startpos.Y < startpos2.Y ? outlinepen1 : outlinepen2, endpos, rp1);
                    // The same top test as above picks the colors, now on the left-hand ends, and
                    // both extensions are registered for hit testing.
                    p.Graphics.DrawLine(startpos.Y < startpos2.Y ? outlinepen2 : outlinepen1, endpos2, rp2);
                    this.RegisterObjectRegion(new LineRegion(endpos, rp1));
                    this.RegisterObjectRegion(new LineRegion(endpos2, rp2));
                }
            }
        }

        /// <summary>
        /// Indicates whether this object's lines are to be extended beyond the
        /// points where they are visible.  Extended lines continue to the right
        /// indefinitely.
        /// </summary>
        [PropertyConfig("Extend Lines", "Whether to extend the channel lines out on chart.", 0)]
        [DefaultValue(false)]
        [DefaultOverridable(true)]
        public bool ExtendLines { get { return this.mExtendLines; } set { this.mExtendLines = value; } }

        /// <summary>
        /// Specifies the color of the top line.
        /// </summary>
        [PropertyConfig("Top Line Color", "The color to draw the top channel line.", 0)]
        [DefaultValue(typeof(Color), "Black")]
        [DefaultOverridable(true)]
        public Color TopLineColor { get { return this.mTopLineColor; } set { this.mTopLineColor = value; } }

        /// <summary>
        /// Specifies the color of the bottom line.
        /// </summary>
        [PropertyConfig("Bottom Line Color", "The color to draw the bottom channel line.", 0)]
        [DefaultValue(typeof(Color), "Red")]
        [DefaultOverridable(true)]
        public Color BottomLineColor { get { return this.mBottomLineColor; } set { this.mBottomLineColor = value; } }

        /// <summary>
        /// Specifies the thickness (in pixels) of the line.
        /// </summary>
        [PropertyConfig("Line Thickness", "The thickness of the channel lines.", 1, MinValue = 0, MaxValue = 5)]
        [DefaultValue(1)]
        [DefaultOverridable(true)]
        public int Thickness { get { return this.mLineThickness; } set { this.mLineThickness = value; } }

        /// <summary>
        /// Specifies the price distance of the secondary line from the first line.
        /// </summary>
        [PropertyConfig("Price Delta", "The width of the channel in ticks.", 1, MinValue = 0, MaxValue = 5000)]
        [DefaultValue(10)]
        [DefaultOverridable(true)]
        public double PriceDelta { get { return this.mPriceDelta; } set { this.mPriceDelta = value; } }

        protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
        {
            int handleId = (int)handle.Id();

            // The new position is rebuilt from the raw screen point, and the supplied newpt is not
            // used.
            AnchorPoint position = this.GetPositionAnchorPoint(newpos.X, newpos.Y);
            // Ids above 4 are the midpoint handles, which move a whole line; ids 1 to 4 move
            // single ends.
            if (handleId > 4)
            {
                switch (handleId)
                {
                    // Dragging the second line's midpoint sets the offset to the cursor price
                    // minus the price at the base midpoint, so the second line passes through the
                    // cursor and the base line stays; e.g. base midpoint 1500 dragged to 1510
                    // gives a delta of 10.
                    case 6:
                        Point startpos = this.GetAnchorPointPosition(Points[0]);
                        Point endpos = this.GetAnchorPointPosition(Points[1]);
                        Point midpos = new Point((startpos.X + endpos.X) / 2, (startpos.Y + endpos.Y) / 2);

                        double yprice1 = this.Panel.ValueScale.PositionValue(midpos.Y, true);
                        double yprice2 = this.Panel.ValueScale.PositionValue(newpos.Y, true);

                        this.mPriceDelta = (yprice2 - yprice1);
                        break;

                    // Dragging the base midpoint computes how far the cursor is from the base
                    // line's middle value.
                    default:
                         startpos = this.GetAnchorPointPosition(Points[0]);
                         endpos = this.GetAnchorPointPosition(Points[1]);
                         midpos = new Point((startpos.X + endpos.X) / 2, (startpos.Y + endpos.Y) / 2);

                         AnchorPoint middlepos = this.GetPositionAnchorPoint(midpos.X, midpos.Y, false, false);

                         double valuedelta = middlepos.Value - position.Value;

                        // Both base anchors move by the same amount, and the offset grows by that
                        // amount, so the second line's prices stay where they were: with midpoint
                        // 1500 and cursor 1490, valuedelta is 10, the base falls by 10 and the
                        // delta rises by 10.
                        this.Points[0] = new AnchorPoint(this.Points[0].Time, this.Points[0].Offset, this.Points[0].Value - valuedelta);
                        this.Points[1] = new AnchorPoint(this.Points[1].Time, this.Points[1].Offset, this.Points[1].Value - valuedelta);
                        this.mPriceDelta += valuedelta;
                        break;
                }
            }
            else
            {
                switch (handleId)
                {
                    // Moving a base end moves the second line's matching end too, since it is
                    // always derived from the base plus the offset.
                    case 1:
                        Points[0] = position;
                        break;
                    case 2:
                        Points[1] = position;
                        break;
                    // Dragging a second line end places the base end at the same time with the
                    // value minus the offset, so both ends move together and the channel width
                    // stays the same.
                    case 3:
                        this.Points[0] = new AnchorPoint(position.Time, position.Offset, position.Value - this.mPriceDelta);
                        break;
                    case 4:
                        this.Points[1] = new AnchorPoint(position.Time, position.Offset, position.Value - this.mPriceDelta);
                        break;
                }
            }
        }
    }
}
