using System;
using System.Drawing;
using System.ComponentModel;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.Util;

namespace DALLEDEX.T4Chart.UserObjects
{
    /// <summary>
    /// The Box object draws a filled rectangle on the grid.
    /// </summary>
    [ConfigurableAttribute("Box", "Draws a box on the chart.", UserDefaults = true)]
    class Box : UserObject, IConfigurable
    {
        private Color mColor = Color.Blue;
        private int mFillOpacity = 10;
        private int mBorderThickness = 1;

        /// <summary>
        /// The standard constructor.
        /// </summary>
        public Box()
        {
        }

        /// <summary>
        /// Create a new box object.
        /// </summary>
        /// <param name="panel">The panel this box is drawn on.</param>
        /// <param name="market">The market this box is drawn for.</param>
        /// <param name="points">The two opposite corner points of the Box.</param>
        /// <param name="active">Whether the box is created with an active handle.</param>
        public Box(ChartPanel panel, StudyMarket market, AnchorPoint[] points, bool active)
            : base(panel, market, points, active ? new ObjectHandle(new Point(0, 0), 2) : null)
        {
        }

        #region ISerialize Members

        /// <summary>
        /// Returns a pre-defined, explicit name for the serializer to
        /// use upon deserialization.
        /// </summary>
        public string ObjectName { get { return "Box"; } }

        /// <summary>
        /// Returns a unique guid that identifies this box.
        /// </summary>
        string IConfigurable.ObjectId { get { return this.Guid.ToString(); } }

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
        /// Refers to this specific object type: <see cref="ChartTool.Box"/>.
        /// </summary>
        public override ChartTool Type { get { return ChartTool.Box; } }

        /// <summary>
        /// Draw this object using the specified paint arguments.
        /// </summary>
        /// <param name="p">The graphics and scales to paint with.</param>
        protected override void OnPaint(PaintArgs p)
        {
            Point startpos = this.GetAnchorPointPosition(Points[0]);
            Point endpos = this.GetAnchorPointPosition(Points[1]);

            int width = (endpos.X - startpos.X);
            int height = (endpos.Y - startpos.Y);

            // The rectangle is normalised to a top-left origin with positive size, so the box
            // still draws when it is dragged up or to the left.
            int x = (width >= 0 ? startpos.X : endpos.X);
            int y = (height >= 0 ? startpos.Y : endpos.Y);
            width = Math.Abs(width);
            height = Math.Abs(height);

            Rectangle r = new Rectangle(x, y, width, height);
            Rectangle clip = Rectangle.Round(p.PlotRect);

            // Nothing is drawn or registered when the box lies wholly outside the plot area, so an
            // off-screen box can be neither hit nor dragged.
            if (r.IntersectsWith(clip))
            {
                // draw the box itself
                //
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    Color basecolor = this.mColor;
                    // The percentage maps onto an alpha of 0 to 255: 10% gives round(25.5) = 26
                    // with midpoint away from zero, and 100% gives 255.
                    int opacity = (int)Math.Round(255 * (this.mFillOpacity / 100.0), MidpointRounding.AwayFromZero);
                    Color bgcolor = Color.FromArgb(opacity, basecolor);

                    Pen outlinepen = new Pen(basecolor);
                    outlinepen.Width = this.mBorderThickness;
                    disposables.Add(outlinepen);

                    Brush bgbrush = new SolidBrush(bgcolor);
                    disposables.Add(bgbrush);

                    p.Graphics.FillRectangle(bgbrush, r);
                    // The fill is always drawn; a thickness of 0 drops only the border.
                    if (this.mBorderThickness > 0)
                    {
                        p.Graphics.DrawRectangle(outlinepen, r);
                    }

                    this.RegisterObjectRegion(new RectRegion(r));

                    // draw the anchor handles if the necessary...
                    //
                    if (this.ObjectState == ObjectState.Selected || this.ObjectState == ObjectState.GroupSelected || this.ObjectState == ObjectState.Highlighted)
                    {
                        IObjectHandle endhandle1 = new ObjectHandle(startpos, 1);
                        IObjectHandle endhandle2 = new ObjectHandle(endpos, 2);
                        // Handles 3 and 4 are the two mixed corners, taking X from one anchor and
                        // Y from the other.
                        IObjectHandle endhandle3 = new ObjectHandle(new Point(startpos.X, endpos.Y), 3);
                        IObjectHandle endhandle4 = new ObjectHandle(new Point(endpos.X, startpos.Y), 4);

                        endhandle1.PaintHandle(p.Graphics, this.ObjectState);
                        endhandle2.PaintHandle(p.Graphics, this.ObjectState);
                        endhandle3.PaintHandle(p.Graphics, this.ObjectState);
                        endhandle4.PaintHandle(p.Graphics, this.ObjectState);

                        this.RegisterObjectHandle(endhandle1);
                        this.RegisterObjectHandle(endhandle2);
                        this.RegisterObjectHandle(endhandle3);
                        this.RegisterObjectHandle(endhandle4);
                    }
                }
            }
        }

        /// <summary>
        /// The color of the box.
        /// </summary>
        [PropertyConfig("Box Color", "The color to draw the box.", 0)]
        [DefaultValue(typeof(Color), "Blue")]
        [DefaultOverridable(true)]
        public Color LineColor { get { return this.mColor; } set { this.mColor = value; } }

        /// <summary>
        /// The opacity of the color that fills the inside of the box.
        /// </summary>
        [PropertyConfig("Fill Opacity", "How opaque the interior of the box is to be filled.", 1, MinValue = 0, MaxValue = 100)]
        [DefaultValue(10)]
        [DefaultOverridable(true)]
        public int FillOpacity { get { return this.mFillOpacity; } set { this.mFillOpacity = value; } }

        /// <summary>
        /// The thickness (in pixels) of the border lines.
        /// </summary>
        [PropertyConfig("Border Thickness", "The thickness of the border.", 1, MinValue = 0, MaxValue = 5)]
        [DefaultValue(1)]
        [DefaultOverridable(true)]
        public int Thickness { get { return this.mBorderThickness; } set { this.mBorderThickness = value; } }

        protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
        {
            // Handle ids match the numbers given in OnPaint: 1 and 2 move a whole anchor, while 3
            // and 4 move a mixed corner.
            int handleId = (int)handle.Id();

            // The position is derived from the pixel location itself, not from the newpt argument.
            AnchorPoint position = this.GetPositionAnchorPoint(newpos.X, newpos.Y);
            switch (handleId)
            {
                case 1:
                    Points[0] = position;
                    break;
                case 2:
                    Points[1] = position;
                    break;
                case 3:
                    // For handle 3, the corner's time goes to point 0 and its value to point 1, so
                    // the opposite corner, handle 4, stays fixed.
                    this.Points[0] = new AnchorPoint(position.Time, position.Offset, this.Points[0].Value);
                    this.Points[1] = new AnchorPoint(this.Points[1].Time, this.Points[1].Offset, position.Value);
                    break;
                case 4:
                    // For handle 4, the value goes to point 0 and the time to point 1, the mirror
                    // image of handle 3.
                    this.Points[0] = new AnchorPoint(this.Points[0].Time, this.Points[0].Offset, position.Value);
                    this.Points[1] = new AnchorPoint(position.Time, position.Offset, this.Points[1].Value);
                    break;
            }
        }
    }
}
