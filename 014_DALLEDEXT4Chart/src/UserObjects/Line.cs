/*
 * Draws a straight segment between two anchors, clipped to the plot area, and lets the user drag
 * either end. OnPaint registers the visible part as the hit region. When the line is selected,
 * group-selected or highlighted, it also paints and registers handles 1 and 2 at the unclipped
 * anchor positions, and OnMoveHandle maps those ids back to Points[0] and Points[1].
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;


namespace DALLEDEX.T4Chart.UserObjects
{
    [Configurable("Line", "Draws a simple line on the chart.", UserDefaults = true)]
    class Line : UserObject, IConfigurable
    {
        private Color mLineColor = Color.Red;
        private Int32 mLineThickness = 1;


        /// <summary>
        /// Constructor for serialization
        /// </summary>
        public Line()
        {
        }
        
        /// <summary>
        /// Constructs a new line object
        /// </summary>
        public Line(ChartPanel panel, StudyMarket market, AnchorPoint startpt, AnchorPoint endpt, bool active)
            : base(panel, market, startpt, endpt,
                   active ? new ObjectHandle(new Point(0, 0), 2) : null)
        {
        }


        public string ObjectName
        {
            get { return "Line"; }
        }


        #region IConfigurable interface
        string IConfigurable.ObjectId
        {
            get { return Guid.ToString(); }
        }


        public string Category
        {
            get { return "UserObject"; }
        }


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
        /// Gets the object type
        /// </summary>
        public override ChartTool Type
        {
            get { return ChartTool.Line; }
        }


        /// <summary>
        /// Paints the line
        /// </summary>
        protected override void OnPaint(PaintArgs p)
        {
            var pt1 = GetAnchorPointPosition(Points[0]);
            var pt2 = GetAnchorPointPosition(Points[1]);
            var plotpt1 = pt1;
            var plotpt2 = pt2;
            // pt1 and pt2 stay as the true anchor positions for the handles, while plotpt1 and
            // plotpt2 are clipped to the visible part. When the clip call returns false nothing is
            // drawn or registered, so the line cannot be hit.
            if (Geometry.ClipLineSegmentToRect(ref plotpt1, ref plotpt2, Rectangle.Round(p.PlotRect)))
            {
                // The tracker disposes the pen created on each paint.
                using (var tracker = new DisposableCollection())
                {
                    var pen = new Pen(mLineColor);
                    pen.Width = mLineThickness;
                    tracker.Add(pen);
                    p.Graphics.DrawLine(pen, plotpt1, plotpt2);

                    if (ObjectState == ObjectState.Selected ||
                                        ObjectState == ObjectState.GroupSelected ||
                                        ObjectState == ObjectState.Highlighted)
                    {
                        // Each handle id is the Points index plus one, the mapping OnMoveHandle
                        // relies on. Because the handles use unclipped positions, an end outside
                        // the plot still gets a registered handle, but at that outside position.
                        IObjectHandle oh1 = new ObjectHandle(pt1, 1);
                        IObjectHandle oh2 = new ObjectHandle(pt2, 2);
                        oh1.PaintHandle(p.Graphics, ObjectState);
                        oh2.PaintHandle(p.Graphics, ObjectState);
                        RegisterObjectHandle(oh1);
                        RegisterObjectHandle(oh2);
                    }

                    RegisterObjectRegion(new LineRegion(plotpt1, plotpt2));
                }
            }
        }


        /// <summary>
        /// Gets/sets the color for drawing the line.
        /// </summary>
        [PropertyConfig("Line Color", "The color to draw the line.", 0)]
        [DefaultValue(typeof (Color), "Red")]
        [DefaultOverridable(true)]
        public Color LineColor
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }


        /// <summary>
        /// Gets/sets thickness of the line.
        /// </summary>
        [PropertyConfig("Thickness", "The thickness of the line.", 1, MinValue = 0, MaxValue = 5)]
        [DefaultValue(1)]
        [DefaultOverridable(true)]
        public Int32 Thickness
        {
            get { return mLineThickness; }
            set { mLineThickness = value; }
        }


        /// <summary>
        /// The dragged pixel position is converted to a full anchor, so the end moves in both time
        /// and price. Any id other than 1 or 2 is ignored.
        /// </summary>
        protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
        {
            var hId = (Int32) handle.Id();
            var pt = GetPositionAnchorPoint(newpos.X, newpos.Y);
            switch (hId)
            {
                case 1:
                    Points[0] = pt;
                    break;
                case 2:
                    Points[1] = pt;
                    break;
            }
        }
    }
}
