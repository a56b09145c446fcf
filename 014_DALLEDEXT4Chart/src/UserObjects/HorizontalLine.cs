/*
 * Draws a line across the full width of the plot area at the screen height of its single anchor
 * point, ignoring the anchor's time. OnPaint returns before drawing or registering a hit region
 * when that height falls above or below the plot area. Dragging any handle moves the one anchor,
 * and the tool's time range is unbounded.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.ComponentModel;

using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.UserObjects
{
    /// <summary>Horizontal Line Drawing Tool</summary>
    [Configurable("Horizontal Line", "Draws a fixed horizontal line on the chart.", UserDefaults=true)]
    class HorizontalLine : UserObject, IConfigurable
    {
        /// <summary>
        /// Defaults match the DefaultValue attributes on LineColor and Thickness.
        /// </summary>
        private Color mLineColor         = Color.LightGreen;
        private int mLineThickness       = 2;

        /// <summary>Required for serialization</summary>
        public HorizontalLine() : base()
        {
        }

        /// <summary>Constructs a chart tool.</summary>
        public HorizontalLine(ChartPanel panel, StudyMarket market, AnchorPoint[] points, bool active) :
            base(panel, market, new AnchorPoint[] { points[0] }, 
                 active ? new ObjectHandle(new Point(0, 0), 1) : null)
        { }

        /// <summary>The name of this Drawing Tool</summary>
        public string ObjectName { get { return "HorizontalLine"; } }
        
        /// <summary>A unique identifier for this drawing tool.</summary>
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

        /// <summary>The type of this Drawing Tool.</summary>
        public override ChartTool Type { get { return ChartTool.HorizontalLine; } }
        
        /// <summary>Draws the tool.</summary>
        protected override void OnPaint(PaintArgs p) 
        {
            // Only the anchor's Y is used; its time does not change where the line appears.
            Point hnng = this.GetAnchorPointPosition(this.Points[0]);
            // An anchor outside the plot's vertical range draws nothing and registers no hit
            // region.
            if (hnng.Y < p.PlotRect.Top || hnng.Y > p.PlotRect.Bottom) return;

            using (DisposableCollection resources = new DisposableCollection())
            {

                // The line spans the plot rectangle from its left edge to its right edge.
                Point p1 = new Point((int)p.PlotRect.Left, hnng.Y);
                Point p2 = new Point((int)p.PlotRect.Right, hnng.Y);

                Pen pen = new Pen(this.mLineColor);
                // The width is set after construction because Pen(Color) starts at width 1.
                pen.Width      = this.mLineThickness;
                resources.Add(pen);

                p.Graphics.DrawLine(pen, p1, p2);

                if (this.ObjectState == ObjectState.Selected ||
                    this.ObjectState == ObjectState.GroupSelected ||
                    this.ObjectState == ObjectState.Highlighted)
                {
                    // End handles are painted while selected or highlighted but not registered
                    // with RegisterObjectHandle.
                    IObjectHandle h1 = new ObjectHandle(p1, 1);
                    IObjectHandle h2 = new ObjectHandle(p2, 2);

                    h1.PaintHandle(p.Graphics, this.ObjectState);
                    h2.PaintHandle(p.Graphics, this.ObjectState);
                }

                // The whole visible segment is the hit region.
                this.RegisterObjectRegion(new LineRegion(p1, p2));
            }
        }

        protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
        {
            // Whichever handle is dragged, the single anchor takes the new point, and only its
            // value affects drawing.
            this.Points[0] = newpt;
        }

        /// <summary>The range in time that this tool occupies.</summary>
        public override TimeRange TimeRange
        {
            // The line covers all time, whatever the anchor's time.
            get { return TimeRange.Infinite; }
        }

        [PropertyConfig("Line Color", "The color to draw the line.", 0)]
        [DefaultValue(typeof(Color), "LightGreen")]
        [DefaultOverridable(true)]
        public Color LineColor
        {
            get { return this.mLineColor; }
            set
            {
                this.mLineColor = value;
            }
        }

        /// <summary>
        /// The limits 0 to 5 are declared in the attribute; the setter itself stores any value.
        /// </summary>
        [PropertyConfig("Thickness", "The thickness of the line.", 1, MinValue=0.0, MaxValue=5)]
        [DefaultValue(2)]
        [DefaultOverridable(true)]
        public int Thickness
        {
            get { return this.mLineThickness; }
            set
            {
                this.mLineThickness = value;
            }
        }

    }
}
