using System;
using System.Drawing;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Chart.Util;

namespace DALLEDEX.T4Chart.ComparativeChart.Chart
{
    /// <summary>
    /// The depth offsets of a 3D chart: the offset of the back plane, the margin and the spacing
    /// between the series' planes; TotalOffset is their sum.
    /// </summary>
    internal class Offsets3D
    {
        public PointF Offset { get; set; } = PointF.Empty;
        public PointF MarginOffset { get; set; } = PointF.Empty;
        public PointF SpacingOffset { get; set; } = PointF.Empty;

        public PointF TotalOffset
        {
            get { return new PointF(Offset.X + MarginOffset.X + SpacingOffset.X, Offset.Y + MarginOffset.Y + SpacingOffset.Y); }
        }
    }

    /// <summary>
    /// How a text is drawn: colour, font style and alignment around its anchor.
    /// </summary>
    internal class ChartStyle
    {
        public Color TextColor { get; set; } = Color.Black;
        public FontStyle FontStyle { get; set; } = FontStyle.Regular;
        public StringAlignment TextHorizAlignment { get; set; } = StringAlignment.Near;
        public StringAlignment TextVertAlignment { get; set; } = StringAlignment.Center;

        public ChartStyle Copy()
        {
            return (ChartStyle)MemberwiseClone();
        }
    }

    /// <summary>
    /// How a series is drawn: its colour and line width.
    /// </summary>
    internal class SeriesStyle
    {
        public SeriesStyle() : this(Color.Blue)
        {
        }

        public SeriesStyle(Color color)
        {
            Color = color;
        }

        public Color Color { get; set; }
        public float PenWidth { get; set; } = 1f;

        public SeriesStyle Copy()
        {
            return (SeriesStyle)MemberwiseClone();
        }
    }

    /// <summary>
    /// Line charts: how a missing value is drawn (as zero, or bridged).
    /// </summary>
    internal class LineOptions
    {
        public GapHandling GapHandling { get; set; } = GapHandling.Zero;
        public bool ShowPoints { get; set; } = true;
    }

    /// <summary>
    /// A text at an anchor point, rotated by Rotation degrees around it and placed on the side
    /// AnchorPos names (Right: the text ends at the anchor).
    /// </summary>
    internal class TextElement
    {
        public enum AnchorPosition
        {
            Left,
            Right,
            Top,
            Bottom,
            Center
        }

        public string Text { get; set; } = string.Empty;
        public AnchorPosition AnchorPos { get; set; } = AnchorPosition.Center;
        public PointF AnchorPoint { get; set; }
        public ChartStyle Style { get; set; } = new ChartStyle();
        public int InternalMargin { get; set; }
        public float Rotation { get; set; }
        public float MaxTextWidth { get; set; } = float.MaxValue;
        public Font Font { get; set; }

        private Font UsedFont(ChartStyle style)
        {
            var basefont = Font ?? SystemFonts.DefaultFont;
            return style.FontStyle == basefont.Style ? basefont : new Font(basefont, style.FontStyle);
        }

        /// <summary>
        /// The space the rotated text takes (its bounding box).
        /// </summary>
        public SizeF GetSize(Graphics g)
        {
            var font = UsedFont(Style);
            SizeF sz = g.MeasureString(Text ?? string.Empty, font, (int)Math.Min(MaxTextWidth, int.MaxValue));
            if (font != (Font ?? SystemFonts.DefaultFont)) font.Dispose();
            double a = Rotation * Math.PI / 180.0;
            float w = sz.Width + 2 * InternalMargin, h = sz.Height + 2 * InternalMargin;
            return new SizeF((float)(Math.Abs(w * Math.Cos(a)) + Math.Abs(h * Math.Sin(a))),
                             (float)(Math.Abs(w * Math.Sin(a)) + Math.Abs(h * Math.Cos(a))));
        }

        public void Paint(Graphics g, ChartStyle style)
        {
            style = style ?? Style;
            var font = UsedFont(style);
            var state = g.Save();
            try
            {
                SizeF sz = g.MeasureString(Text ?? string.Empty, font, (int)Math.Min(MaxTextWidth, int.MaxValue));
                g.TranslateTransform(AnchorPoint.X, AnchorPoint.Y);
                // a positive rotation turns the text counter-clockwise: a label ending at its
                // tick hangs down to the left of it
                g.RotateTransform(-Rotation);
                float x, y;
                switch (AnchorPos)
                {
                    case AnchorPosition.Right: x = -sz.Width - InternalMargin; y = -sz.Height / 2; break;
                    case AnchorPosition.Left: x = InternalMargin; y = -sz.Height / 2; break;
                    case AnchorPosition.Top: x = -sz.Width / 2; y = InternalMargin; break;
                    case AnchorPosition.Bottom: x = -sz.Width / 2; y = -sz.Height - InternalMargin; break;
                    default: x = -sz.Width / 2; y = -sz.Height / 2; break;
                }
                using (var brush = new SolidBrush(style.TextColor))
                    g.DrawString(Text ?? string.Empty, font, brush, new RectangleF(x, y, sz.Width + 1, sz.Height + 1));
            }
            finally
            {
                g.Restore(state);
                if (font != (Font ?? SystemFonts.DefaultFont)) font.Dispose();
            }
        }
    }

    /// <summary>
    /// Lets the host restyle a text of the chart (a category label).
    /// </summary>
    internal class CustomTextStyleEventArgs : EventArgs
    {
        public enum TextType
        {
            CategoryAxisLabel,
            ValueAxisLabel,
            DataLabel
        }

        public CustomTextStyleEventArgs(TextType type, int seriesIndex, int categoryIndex, ChartStyle style)
        {
            Type = type;
            SeriesIndex = seriesIndex;
            CategoryIndex = categoryIndex;
            Style = style;
        }

        public TextType Type { get; }
        public int SeriesIndex { get; }
        public int CategoryIndex { get; }
        public ChartStyle Style { get; }
    }

    /// <summary>
    /// Lets the host draw a bar itself (Handled: the chart does not draw it).
    /// </summary>
    internal class CustomRenderBarEventArgs : EventArgs
    {
        public CustomRenderBarEventArgs(Graphics g, RectangleF barRect, double barValue, int seriesIndex, int categoryIndex, Pen borderPen)
        {
            Graphics = g;
            BarRect = barRect;
            BarValue = barValue;
            SeriesIndex = seriesIndex;
            CategoryIndex = categoryIndex;
            BorderPen = borderPen;
        }

        public Graphics Graphics { get; }
        public RectangleF BarRect { get; }
        public double BarValue { get; }
        public int SeriesIndex { get; }
        public int CategoryIndex { get; }
        public Pen BorderPen { get; }
        public bool Handled { get; set; }
    }

    /// <summary>
    /// Lets the host change a bar's colour and border width.
    /// </summary>
    internal class CustomStyleBarEventArgs : EventArgs
    {
        public CustomStyleBarEventArgs(double barValue, int seriesIndex, int categoryIndex, Color barColor, int borderSize)
        {
            BarValue = barValue;
            SeriesIndex = seriesIndex;
            CategoryIndex = categoryIndex;
            BarColor = barColor;
            BorderSize = borderSize;
        }

        public double BarValue { get; }
        public int SeriesIndex { get; }
        public int CategoryIndex { get; }
        public Color BarColor { get; set; }
        public int BorderSize { get; set; }
    }

    /// <summary>
    /// Lets the host change a series' style (a copy) before it is drawn.
    /// </summary>
    internal class CustomSeriesStyleEventArgs : EventArgs
    {
        public CustomSeriesStyleEventArgs(int seriesIndex, SeriesStyle style)
        {
            SeriesIndex = seriesIndex;
            Style = style;
        }

        public int SeriesIndex { get; }
        public SeriesStyle Style { get; }
    }

    /// <summary>
    /// A value axis of the comparative chart: a scale drawn along one side of the plot.
    /// </summary>
    internal abstract class ValueAxis
    {
        public enum AxisPosition
        {
            Left,
            Right,
            Top,
            Bottom
        }

        protected ValueScale mScale;
        protected RectangleF mBoundingRect = RectangleF.Empty;
        protected AxisPosition mPos;
        protected ValueAxisOptions mAxisOptions;

        protected ValueAxis(AxisPosition pos, ValueScale scale, ValueAxisOptions opts)
        {
            mPos = pos;
            mScale = scale;
            mAxisOptions = opts;
        }

        public ValueScale Scale { get { return mScale; } set { mScale = value; } }

        public AxisPosition Position { get { return mPos; } }

        public ValueAxisOptions AxisOptions { get { return mAxisOptions; } set { mAxisOptions = value; } }

        public RectangleF BoundingRect { get { return mBoundingRect; } set { mBoundingRect = value; } }

        public abstract void Paint(Graphics g, ChartProperties props);
    }
}
