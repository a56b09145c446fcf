/*
 * Draws an ellipse whose long axis runs between two anchor points and whose half-width is a pixel
 * value set by dragging. Painting converts the anchors to screen points and builds a polygon
 * outline with Geometry.ApproximateEllipse. Each edge of the outline is stroked and registered for
 * hit-testing. When the ellipse is selected or highlighted, painting also shows two end handles
 * and two width handles. OnMoveHandle reads the dragged handle's id to choose between moving an
 * anchor and changing the width.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using Point = System.Drawing.Point;

namespace DALLEDEX.T4Chart.UserObjects;

/// <summary>
///     Implementation of a ellipse drawing tool.
/// </summary>
[Configurable("Ellipse",
    "Draws an ellipse on the grid.",
    UserDefaults = true)]
internal class Ellipse : UserObject, IConfigurable
{
    private Color mLineColor = Color.Red;
    private int mLineThickness = 1;
    /// <summary>
    /// Half-width in pixels rather than price units, so it keeps its screen size when the price
    /// scale zooms; only a width-handle drag changes it.
    /// </summary>
    private int mWidth = 30;

    /// <summary>
    ///     Instantiate a new ellipse drawing tool.
    /// </summary>
    public Ellipse()
    {
    }

    /// <summary>
    ///     Instantiate a new ellipse drawing tool.
    /// </summary>
    public Ellipse(ChartPanel panel, StudyMarket market, AnchorPoint startpt, AnchorPoint endpt, bool active)
        : base(panel, market, startpt, endpt, active ? new ObjectHandle(new Point(0, 0), Handle.End) : null)
    {
    }

    public string ObjectName => "Ellipse";

    string IConfigurable.ObjectId => Guid.ToString();

    public string Category => "UserObject";

    public bool FilterProperty(string propertyname)
    {
        return false;
    }

    public bool IsEnabled(string propertyname)
    {
        return true;
    }

    public override ChartTool Type => ChartTool.Ellipse;

    protected override void OnPaint(PaintArgs p)
    {
        using (DisposableCollection disposables = new())
        {
            var linecolor = mLineColor;
            var linepen = new Pen(linecolor);
            linepen.Width = mLineThickness;
            disposables.Add(linepen);

            var pt1 = GetAnchorPointPosition(Points[0]);
            var pt2 = GetAnchorPointPosition(Points[1]);


            // The centre is the midpoint of the anchors and a is half their distance: anchors at
            // (0, 0) and (80, 60) give centre (40, 30) and a = 50, with b taken from mWidth.
            var m = pt1.X + (pt2.X - pt1.X) / 2f;
            var n = pt1.Y + (pt2.Y - pt1.Y) / 2f;
            var a = Geometry.Distance(pt1, pt2) / 2f;
            float b = mWidth;
            var angle = Geometry.Angle(pt1, pt2);

            var ellipse = Geometry.ApproximateEllipse(m, n, a, b, angle, 36);
            // Consecutive outline points are joined, and each edge becomes its own hit region, so
            // the ellipse is selected near its outline rather than by its interior.
            for (var i = 0; i < ellipse.Length - 1; i++)
            {
                p.Graphics.DrawLine(linepen, ellipse[i], ellipse[i + 1]);
                RegisterObjectRegion(new LineRegion(ellipse[i], ellipse[i + 1]));
            }

            // The closing edge joins the last outline point back to the first.
            p.Graphics.DrawLine(linepen, ellipse[ellipse.Length - 1], ellipse[0]);
            RegisterObjectRegion(new LineRegion(ellipse[ellipse.Length - 1], ellipse[0]));

            if (ObjectState == ObjectState.Selected || ObjectState == ObjectState.GroupSelected ||
                ObjectState == ObjectState.Highlighted)
            {
                var h1 = new ObjectHandle(pt1, Handle.Start);
                var h2 = new ObjectHandle(pt2, Handle.End);
                // Width handles sit at outline indexes 9 and 27, a quarter and three quarters of
                // the way round a 36-point outline, and carry the raw ids 3 and 4.
                var h3 = new ObjectHandle(ellipse[9], Color.Yellow, 3);
                var h4 = new ObjectHandle(ellipse[27], Color.Yellow, 4);

                h1.PaintHandle(p.Graphics, ObjectState);
                h2.PaintHandle(p.Graphics, ObjectState);
                h3.PaintHandle(p.Graphics, ObjectState);
                h4.PaintHandle(p.Graphics, ObjectState);

                RegisterObjectHandle(h1);
                RegisterObjectHandle(h2);
                RegisterObjectHandle(h3);
                RegisterObjectHandle(h4);
            }
        }
    }

    [PropertyConfig("Line Color", "The color to draw the ellipse.", 0)]
    [System.ComponentModel.DefaultValue(typeof(Color), "Red")]
    [DefaultOverridable(true)]
    public Color LineColor
    {
        get => mLineColor;
        set => mLineColor = value;
    }

    [PropertyConfig("Line Thickness", "The thickness of the ellipse.", 1,
        MinValue = 0.0, MaxValue = 5.0)]
    [System.ComponentModel.DefaultValue(1)]
    [DefaultOverridable(true)]
    public int Thickness
    {
        get => mLineThickness;
        set => mLineThickness = value;
    }

    private Point GetCenterPoint()
    {
        var pt1 = GetAnchorPointPosition(Points[0]);
        var pt2 = GetAnchorPointPosition(Points[1]);

        return new Point(pt1.X + (pt2.X - pt1.X) / 2, pt1.Y + (pt2.Y - pt1.Y) / 2);
    }

    protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
    {
        // Ids above Handle.End change the width, Start and End move an anchor, and any other id
        // does nothing.
        var handleType = (Handle)handle.Id();

        // The new anchor is recomputed from the raw mouse position instead of taken from newpt.
        var newanchorpoint = GetPositionAnchorPoint(newpos.X, newpos.Y);

        if (handleType > Handle.End)
        {
            var pt1 = GetAnchorPointPosition(Points[0]);
            var pt2 = GetAnchorPointPosition(Points[1]);

            // The new half-width is the mouse's distance from the line through the anchors,
            // truncated to whole pixels: 42.7 px sets mWidth to 42.
            var h = (int)Geometry.LinePointDist(pt1, pt2, newpos, false);

            // Math.Max keeps the stored width at 0 or above.
            mWidth = Math.Max(0, h);
        }
        else
        {
            switch (handleType)
            {
                case Handle.Start:
                    Points[0] = newanchorpoint;
                    break;
                case Handle.End:
                    Points[1] = newanchorpoint;
                    break;
            }
        }
    }
}
