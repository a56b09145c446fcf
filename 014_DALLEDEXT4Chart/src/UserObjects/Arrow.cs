using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Util;

namespace DALLEDEX.T4Chart.UserObjects
{
    /// <summary>
    /// An arrow from its first point to its second, the head at the second point. Handles 1 and
    /// 2 move the tail and the head.
    /// </summary>
    [Configurable("Arrow", "Draws an arrow on the chart.", UserDefaults = true)]
    internal class Arrow : UserObject, IConfigurable
    {
        private Color mLineColor = Color.Red;
        private int mLineThickness = 2;

        public Arrow()
        {
        }

        public Arrow(ChartPanel panel, StudyMarket market, AnchorPoint[] points, bool active)
            : base(panel, market, new AnchorPoint[] { points[0], points.Length > 1 ? points[1] : points[0] },
                   active ? new ObjectHandle(new Point(0, 0), 2) : null)
        {
        }

        public string ObjectName
        {
            get { return "Arrow"; }
        }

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

        public override ChartTool Type
        {
            get { return ChartTool.Arrow; }
        }

        protected override void OnPaint(PaintArgs p)
        {
            var tail = GetAnchorPointPosition(Points[0]);
            var head = GetAnchorPointPosition(Points[1]);
            var plottail = tail;
            var plothead = head;
            if (!Geometry.ClipLineSegmentToRect(ref plottail, ref plothead, Rectangle.Round(p.PlotRect)))
                return;

            using (var tracker = new DisposableCollection())
            {
                var pen = new Pen(mLineColor, mLineThickness);
                tracker.Add(pen);
                // the head is drawn only when the arrow's end is on the plot
                if (plothead == head)
                    pen.CustomEndCap = new AdjustableArrowCap(4, 4, true);
                p.Graphics.DrawLine(pen, plottail, plothead);

                if (ObjectState == ObjectState.Selected ||
                    ObjectState == ObjectState.GroupSelected ||
                    ObjectState == ObjectState.Highlighted)
                {
                    IObjectHandle oh1 = new ObjectHandle(tail, 1);
                    IObjectHandle oh2 = new ObjectHandle(head, 2);
                    oh1.PaintHandle(p.Graphics, ObjectState);
                    oh2.PaintHandle(p.Graphics, ObjectState);
                    RegisterObjectHandle(oh1);
                    RegisterObjectHandle(oh2);
                }

                RegisterObjectRegion(new LineRegion(plottail, plothead));
            }
        }

        protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
        {
            var pt = GetPositionAnchorPoint(newpos.X, newpos.Y);
            switch ((int)handle.Id())
            {
                case 1:
                    Points[0] = pt;
                    break;
                case 2:
                    Points[1] = pt;
                    break;
            }
        }

        [PropertyConfig("Line Color", "The color to draw the arrow.", 0)]
        [DefaultValue(typeof(Color), "Red")]
        [DefaultOverridable(true)]
        public Color LineColor
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }

        [PropertyConfig("Thickness", "The thickness of the arrow.", 1, MinValue = 1, MaxValue = 5)]
        [DefaultValue(2)]
        [DefaultOverridable(true)]
        public int Thickness
        {
            get { return mLineThickness; }
            set { mLineThickness = value; }
        }
    }
}
