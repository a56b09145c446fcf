/*
 * Draws a fan of lines from the earlier of two anchor points toward price levels spaced between
 * the anchors by configurable ratios. The ratios are held in mAngles as fractions and come from
 * the constructor defaults, the parsed CustomAngles text or the Angles setter. OnPaint turns each
 * ratio into a price at the later anchor's time, converts it to pixels and draws a line to it from
 * the earlier anchor. Each line can be extended to the plot edge, and a dashed right-angle frame
 * is added when the fan is highlighted or selected. OnMoveHandle moves the anchor that matches the
 * dragged handle.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing.Drawing2D;
using System.Globalization;
using DALLEDEX.T4Chart.Util;
using System.Drawing;
using DALLEDEX.T4Grid.Configuration;
using Point = System.Drawing.Point;

namespace DALLEDEX.T4Chart.UserObjects;

/// <summary>
///     Implementation of a fan lines drawing tool.
/// </summary>
[Configurable("Fan Lines",
    "Draws a set of adjustable fan line on the chart.",
    UserDefaults = true)]
internal class FanLines : UserObject, IConfigurable
{
    private Color mLineColor = Color.Red;
    private bool mExtendLines = true;
    /// <summary>
    /// Percent values as the user enters them; only the CustomAngles setter parses this text into
    /// mAngles, so the initializer alone does not fill the list.
    /// </summary>
    private string mCustomAngles = "0, 38.2, 61.8";


    /// <summary>
    ///     Instantiate a new fan lines drawing tool.
    /// </summary>
    public FanLines()
    {
    }

    /// <summary>
    ///     Instantiate a new fan lines drawing tool.
    /// </summary>
    public FanLines(ChartPanel chart, StudyMarket market, AnchorPoint startpt, AnchorPoint endpt, bool active)
        : base(chart, market, startpt, endpt, active ? new ObjectHandle(new Point(0, 0), Handle.End) : null)
    {
        // Defaults of 0, 38.2 and 61.8 percent are stored as fractions; the parameterless
        // constructor adds none, so its list stays empty until CustomAngles or Angles is set.
        mAngles.Add(0d);
        mAngles.Add(0.382);
        mAngles.Add(0.618);
    }

    public string ObjectName => "Fan Lines";

    public string ObjectId => Guid.ToString();

    public string Category => "UserObject";

    public bool FilterProperty(string propertyname)
    {
        return false;
    }

    public bool IsEnabled(string propertyname)
    {
        return true;
    }

    public override ChartTool Type => ChartTool.FanLines;

    /// <summary>
    /// Boxed fractions in 0..1; the Angles getter converts every element to double, so only doubles
    /// belong here.
    /// </summary>
    private readonly ArrayList mAngles = new();

    protected override void OnPaint(PaintArgs p)
    {
        // The anchor with the earlier time is the fan's origin; when both times are equal,
        // Points[1] becomes the origin.
        var as1 = Points[0].Time < Points[1].Time;
        var onpt = as1 ? Points[0] : Points[1];
        var offpt = as1 ? Points[1] : Points[0];

        using (DisposableCollection disposables = new())
        {
            var areacolor = Color.FromArgb(125, global::System.Drawing.Color.DarkGoldenrod);
            var pen1 = new Pen(areacolor);
            pen1.DashStyle = DashStyle.Dash;
            disposables.Add(pen1);

            var brush1 = new SolidBrush(Color.FromArgb(3, global::System.Drawing.Color.Blue));
            disposables.Add(brush1);

            var linecolor = mLineColor;
            var pen2 = new Pen(linecolor);
            disposables.Add(pen2);

            var xOn = (int)Math.Round(p.TimeScale.GetTimePosition(onpt.Time), 0);
            var xOff = (int)Math.Round(p.TimeScale.GetTimePosition(offpt.Time), 0);
            var yOn = (int)Math.Round(p.ValueScale.ValuePosition(onpt.Value), 0);
            var yOff = (int)Math.Round(p.ValueScale.ValuePosition(offpt.Value), 0);

            var pts = new PointF[mAngles.Count];
            var ptsext = new PointF[mAngles.Count];
            for (var i = 0; i < mAngles.Count; i++)
            {
                double newValue = yOff;
                // Both branches equal offpt.Value + (onpt.Value − offpt.Value) × ratio, so 0 lands
                // on the later anchor's price and 1 on the origin's: with onpt 100, offpt 110 and
                // ratio 0.382, the level is 110 − 10 × 0.382 = 106.18.
                if (onpt.Value < offpt.Value)
                {
                    newValue = offpt.Value - (offpt.Value - onpt.Value) * (double)mAngles[i];
                }
                else
                {
                    newValue = offpt.Value + (onpt.Value - offpt.Value) * (double)mAngles[i];
                }

                var yTarget = (int)Math.Round(p.ValueScale.ValuePosition(newValue), 0);

                // Every target sits at the later anchor's x, so the ratios mark price levels along
                // that vertical.
                pts[i] = new PointF(xOff, yTarget);
                if (mExtendLines)
                {
                    // Extension continues the ray from the origin through the target to the
                    // PlotRect edge; with extension off, the extended point is the target itself.
                    var ext1 = (PointF)ExtendLineRight(new PointF(xOn, yOn), pts[i], p.PlotRect);
                    ptsext[i] = ext1;
                }
                else
                {
                    ptsext[i] = pts[i];
                }
            }

            if (ObjectState == ObjectState.Highlighted || ObjectState == ObjectState.Selected)
            {
                var ellipsepath = new GraphicsPath();
                disposables.Add(ellipsepath);

                // The frame runs along the origin's y to the later anchor's x, then to its y. It
                // is stroked before CloseFigure, so only these two legs are dashed, while the fill
                // covers the closed triangle with nearly transparent blue.
                ellipsepath.AddLine(xOn, yOn, xOff, yOn);
                ellipsepath.AddLine(xOff, yOn, xOff, yOff);

                p.Graphics.DrawPath(pen1, ellipsepath);

                ellipsepath.CloseFigure();
                p.Graphics.FillPath(brush1, ellipsepath);
            }

            for (var i = 0; i < ptsext.Length; i++)
            {
                // With extension off, both calls trace the same segment; only the extended line
                // gets a hit region.
                p.Graphics.DrawLine(pen2, new PointF(xOn, yOn), pts[i]);
                p.Graphics.DrawLine(pen2, new PointF(xOn, yOn), ptsext[i]);

                RegisterObjectRegion(new LineFRegion(new PointF(xOn, yOn), ptsext[i]));
            }

            if (ObjectState == ObjectState.Selected || ObjectState == ObjectState.GroupSelected ||
                ObjectState == ObjectState.Highlighted)
            {
                // Start moves Points[0] and End Points[1], so each id goes to the handle drawn at
                // that anchor.
                var h1 = new ObjectHandle(new Point(xOn, yOn), as1 ? Handle.Start : Handle.End);
                var h2 = new ObjectHandle(new Point(xOff, yOff), as1 ? Handle.End : Handle.Start);

                h1.PaintHandle(p.Graphics, ObjectState);
                h2.PaintHandle(p.Graphics, ObjectState);

                RegisterObjectHandle(h1);
                RegisterObjectHandle(h2);
            }

            // The frame legs are registered on every paint, even when the frame is not drawn, so
            // they remain clickable.
            RegisterObjectRegion(new LineRegion(new Point(xOn, yOn), new Point(xOff, yOn)));
            RegisterObjectRegion(new LineRegion(new Point(xOff, yOn), new Point(xOff, yOff)));
        }
    }

    [PropertyConfig("Line Color", "The color to draw the lines.", 0)]
    [System.ComponentModel.DefaultValue(typeof(global::System.Drawing.Color), "Red")]
    [DefaultOverridable(true)]
    public global::System.Drawing.Color LineColor
    {
        get => mLineColor;
        set => mLineColor = value;
    }

    [PropertyConfig("Extend Lines", "Whether to extend the lines or not.", 0)]
    [System.ComponentModel.DefaultValue(true)]
    [DefaultOverridable(true)]
    public bool ExtendLines
    {
        get => mExtendLines;
        set => mExtendLines = value;
    }

    [PropertyConfig("Custom Angles", "Comma-separated list of custom angles to render the fan lines.", 0)]
    [System.ComponentModel.DefaultValue("0.0, 38.2, 61.8")]
    [DefaultOverridable(true)]
    public string CustomAngles
    {
        get => mCustomAngles;
        set
        {
            mCustomAngles = value;
            // Setting the text reparses it at once, so mAngles follows the new value immediately.
            ParseAndSetCustomAngles();
        }
    }

    private void ParseAndSetCustomAngles()
    {
        mAngles.Clear();

        // Entries are parsed with the invariant culture, so decimals use a dot: "0, 38.2, 61.8"
        // yields 0, 0.382 and 0.618. Blank entries are skipped, and values such as "150" or "abc"
        // are traced and dropped.
        var splits = mCustomAngles.Split(',');
        foreach (var split in splits)
        {
            try
            {
                if (string.IsNullOrEmpty(split.Trim()))
                {
                    continue;
                }

                var d = double.Parse(split, CultureInfo.InvariantCulture);
                if (d is >= 0 and <= 100)
                {
                    mAngles.Add(d / 100);
                }
                else
                {
                    Tracing.InfoTrace("FanLines::ParseAndSetCustomAngles(), Invalid angle specification: '{0}'", split);
                }
            }
            catch
            {
                Tracing.InfoTrace("FanLines::ParseAndSetCustomAngles(), Invalid angle specification: '{0}'", split);
            }
        }
    }

    protected double[] Angles
    {
        // The getter copies the list into a new double array. The setter takes fractions as given,
        // with no division by 100 and no range check, and leaves mCustomAngles untouched.
        get => (double[])mAngles.ToArray(typeof(double));
        set
        {
            mAngles.Clear();
            mAngles.AddRange(value);
        }
    }

    protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
    {
        // Only Start and End are handled, updating Points[0] and Points[1]; any other id leaves
        // the anchors unchanged.
        var handleType = (Handle)handle.Id();

        switch (handleType)
        {
            case Handle.Start:
                Points[0] = newpt;
                break;
            case Handle.End:
                Points[1] = newpt;
                break;
        }
    }
}
