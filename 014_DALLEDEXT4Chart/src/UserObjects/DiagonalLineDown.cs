/*
 * Draws a straight line through a single anchor point, sloping down to the right and extended to
 * both edges of the plot area. The slope comes from the current scales: the second point is five
 * time intervals to the right and five price intervals lower on screen, so the angle follows the
 * zoom and is not tied to fixed prices. Painting registers the visible line as a hit region. When
 * the object is selected or highlighted, painting also registers handles at both clipped ends, and
 * dragging either handle moves the one anchor.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.UserObjects;

/// <summary>
///     Implementation of a diagonal line drawing tool.
/// </summary>
[Configurable("Diagonal Line (Down)",
    "Draws a fixed Diagonal line on the chart.",
    UserDefaults = true)]
internal class DiagonalLineDown : UserObject, IConfigurable
{
    private Color mLineColor = Color.Red;
    private int mLineOpacity = 100;
    private int mLineThickness = 2;

    /// <summary>
    ///     Instantiate a new line drawing tool.
    /// </summary>
    public DiagonalLineDown()
    {
    }

    /// <summary>
    ///     Instantiate a new line drawing tool.
    /// </summary>
    public DiagonalLineDown(ChartPanel panel, StudyMarket market, AnchorPoint[] points, bool active)
        : base(panel, market, new[] { points[0] },
            active ? new ObjectHandle(new Point(0, 0), Handle.Start) : null)
    {
    }

    public string ObjectName => "Diagonal Line (Down)";

    /// <summary>
    /// Explicit interface member: the object's Guid serves as its configuration id only when
    /// accessed through IConfigurable.
    /// </summary>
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

    public override ChartTool Type => ChartTool.DiagonalLineDown;

    protected override void OnPaint(PaintArgs p)
    {
        var tscale = Chart.GetTimeScale();
        var pscale = Panel.ValueScale as PriceScale;

        if (tscale != null && pscale != null)
        {
            PointF pt1 = GetAnchorPointPosition(Points[0]);
            // Screen Y grows downward, so adding to Y puts pt2 below pt1: with IntervalSize 8 on
            // both scales and pt1 at (100, 50), pt2 is (140, 90), a line that falls to the right.
            var pt2 = new PointF(pt1.X + 5 * tscale.IntervalSize, pt1.Y + 5 * pscale.IntervalSize);

            // Both ends are pushed out to PlotRect, so the segment spans the plot wherever the
            // anchor sits.
            PointF ext2 = ExtendLineRight(pt1, pt2, p.PlotRect);
            PointF ext1 = ExtendLineLeft(pt1, pt2, p.PlotRect);

            using (DisposableCollection disposables = new())
            {
                // Opacity 0–100 is scaled to alpha 0–255 and truncated: 100 gives 255 and 50 gives
                // 127.
                var linecolor = Color.FromArgb((int)(mLineOpacity / 100.0 * 255), mLineColor);

                var pen1 = new Pen(linecolor) { Width = mLineThickness, EndCap = LineCap.Round };
                disposables.Add(pen1);

                p.Graphics.DrawLine(pen1, ext2, ext1);
                // The hit region uses the same rounded extended ends as the drawn line, so a click
                // anywhere along the visible line can select it.
                RegisterObjectRegion(new LineRegion(Point.Round(ext2), Point.Round(ext1)));

                if (ObjectState == ObjectState.Selected || ObjectState == ObjectState.GroupSelected ||
                    ObjectState == ObjectState.Highlighted)
                {
                    var h1 = new ObjectHandle(Point.Round(ext2), Handle.Start);
                    h1.PaintHandle(p.Graphics, ObjectState);

                    var h2 = new ObjectHandle(Point.Round(ext1), Handle.End);
                    h2.PaintHandle(p.Graphics, ObjectState);

                    RegisterObjectHandle(h1);
                    RegisterObjectHandle(h2);
                }
                else
                {
                    // When the line is not selected, diamonds sized to the thickness plus two mark
                    // its ends; they are painted but not registered, so they cannot be dragged.
                    var mh1 = new ObjectHandleDiamond(Point.Round(ext2), mLineThickness + 2, Handle.Middle);
                    mh1.PaintHandle(p.Graphics, ObjectState.None);

                    var mh2 = new ObjectHandleDiamond(Point.Round(ext1), mLineThickness + 2, Handle.Middle);
                    mh2.PaintHandle(p.Graphics, ObjectState.None);
                }
            }
        }
    }

    protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
    {
        // The handle id and position are ignored: whichever end is dragged, the anchor moves to
        // newpt, and the line is redrawn through it at the same slope.
        Points[0] = newpt;
    }

    /// <summary>
    /// The line has no time extent of its own, so it counts as covering all times.
    /// </summary>
    public override TimeRange TimeRange => TimeRange.Infinite;

    [PropertyConfig("Line Color", "The color to draw the line.", 0)]
    [System.ComponentModel.DefaultValue(typeof(Color), "Red")]
    [DefaultOverridable(true)]
    public Color LineColor
    {
        get => mLineColor;
        set => mLineColor = value;
    }

    [PropertyConfig("Opacity", "Adjust the transparency of the line.", MinValue = 0.0,
        MaxValue = 100.00)]
    [System.ComponentModel.DefaultValue(100)]
    [DefaultOverridable(true)]
    public int LineOpacity
    {
        get => mLineOpacity;
        set => mLineOpacity = value;
    }

    [PropertyConfig("Thickness", "The thickness of the line.", 1,
        MinValue = 0.0,
        MaxValue = 5.0)]
    [System.ComponentModel.DefaultValue(2)]
    [DefaultOverridable(true)]
    public int Thickness
    {
        get => mLineThickness;
        set => mLineThickness = value;
    }
}
