/*
 * Static GDI+ helpers that paint small chart elements: rounded-rectangle paths, expand/collapse
 * boxes, gradient rings, market-mode swatches, anchored text, edge price tags and candle indicator
 * triangles. The class also has colour helpers for brightness and contrast. Every method draws on
 * the caller's Graphics. The methods that change smoothing save its state first and restore it
 * before returning, and they trace drawing errors instead of throwing them. Brushes, pens, paths
 * and formats made during a call are added to a DisposableCollection held in a using scope.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using DALLEDEX.T4Grid.Types.Extensions;

namespace DALLEDEX.T4Chart.Util
{
    public static class DrawingUtil
    {
        /// <summary>
        /// Chooses how DrawTextLabel places its box around the anchor point; a value matching no
        /// branch leaves the anchor at the box's top-left corner.
        /// </summary>
        public enum AnchorAlignment
        {
            TopCenter,
            BottomCenter,
            MiddleLeft,
            MiddleRight,
            // the names the studies use
            Top = TopCenter,
            Bottom = BottomCenter
        }

        /// <summary>
        /// What to display for the indicator arrow on the candle chart
        /// </summary>
        internal enum IndicatorArrowType
        {
            /// <summary>
            /// Drawn as a right-pointing triangle against the left edge of the arrow rectangle,
            /// where Closing is drawn as a left-pointing one against the right edge.
            /// </summary>
            Opening,

            Closing,

            /// <summary>
            /// Drawn as a right-pointing triangle centred in both directions and at least 7 px
            /// tall.
            /// </summary>
            POC
        }

        /// <summary>
        /// Selects which plot edges DrawPriceLabel tags; Hide matches neither of its branches, so
        /// nothing is drawn and an empty array is returned.
        /// </summary>
        public enum PriceLabelPosition
        {
            Left,
            Right,

            /// <summary>
            /// EnumComboValue shows these Description texts in place of the member names; Left and
            /// Right have none, so their names are shown.
            /// </summary>
            [Description("Left and Right")]
            Both,

            [Description("Hidden")]
            Hide
        }

        /// <summary>
        /// One opaque black 1x1 bitmap, built once by the static constructor and shared by every
        /// caller.
        /// </summary>
        public static readonly Bitmap BlackPixel;

        static DrawingUtil()
        {
            BlackPixel = new Bitmap(1, 1);
            BlackPixel.SetPixel(0, 0, Color.Black);
        }

        /// <summary>
        /// Builds a closed outline with four quarter-circle corners traced clockwise from the
        /// top-left, with arcs starting at 180°, 270°, 0° and 90°, each inside a square
        /// 2*cornerRadius wide, joined by straight edges. The caller owns the returned path.
        /// </summary>
        public static GraphicsPath CreateRoundedRectanglePath(RectangleF rect, int cornerRadius)
        {
            GraphicsPath roundedRect = new GraphicsPath();
            roundedRect.AddArc(rect.X, rect.Y, cornerRadius * 2, cornerRadius * 2, 180, 90);
            roundedRect.AddLine(rect.X + cornerRadius, rect.Y, rect.Right - cornerRadius * 2, rect.Y);
            roundedRect.AddArc(rect.X + rect.Width - cornerRadius * 2, rect.Y, cornerRadius * 2, cornerRadius * 2, 270, 90);
            roundedRect.AddLine(rect.Right, rect.Y + cornerRadius * 2, rect.Right, rect.Y + rect.Height - cornerRadius * 2);
            roundedRect.AddArc(rect.X + rect.Width - cornerRadius * 2, rect.Y + rect.Height - cornerRadius * 2, cornerRadius * 2, cornerRadius * 2, 0, 90);
            roundedRect.AddLine(rect.Right - cornerRadius * 2, rect.Bottom, rect.X + cornerRadius * 2, rect.Bottom);
            roundedRect.AddArc(rect.X, rect.Bottom - cornerRadius * 2, cornerRadius * 2, cornerRadius * 2, 90, 90);
            roundedRect.AddLine(rect.X, rect.Bottom - cornerRadius * 2, rect.X, rect.Y + cornerRadius * 2);
            roundedRect.CloseFigure();
            return roundedRect;
        }

        /// <summary>
        /// Fills and frames rect and draws a horizontal bar 4 px below its top; when collapsed, a
        /// vertical bar 4 px from the left is added, and in a 9x9 rect both bars pass through
        /// (Left+4, Top+4) to form a plus. When disabled, the fill, frame and bars use grey.
        /// </summary>
        public static void DrawExpandCollapseGlyph(Graphics g, Rectangle rect, bool enabled, bool collapsed)
        {
            using var _ = new DisposableCollection();

            var backbrush = enabled ? Brushes.White : Brushes.LightGray;
            var framepen = enabled ? SystemPens.ControlDarkDark : Pens.Gray;
            var glyphpen = enabled ? Pens.Black : Pens.Gray;

            g.FillRectangle(backbrush, rect);
            g.DrawRectangle(framepen, rect);
            g.DrawLine(glyphpen, rect.Left + 2, rect.Top + 4, rect.Right - 2, rect.Top + 4);

            if (collapsed)
            {
                g.DrawLine(glyphpen, rect.Left + 4, rect.Top + 2, rect.Left + 4, rect.Bottom - 2);
            }
        }

        /// <summary>
        /// Fills a ring whose outer ellipse spans Start to End, with the inner ellipse inset by
        /// width*fac. The path uses the default alternate fill mode, so the area inside both
        /// ellipses stays unpainted. Example: Start (0,0), End (100,100) and fac 0.1 give an inset
        /// of 10 and an inner ellipse at (10,10), 80x80.
        /// </summary>
        public static void DrawAnnulus(Graphics g, Point Start, Point End, float fac, Color c1, Color c2)
        {
            var state = g.Save();
            try
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.PixelOffsetMode = PixelOffsetMode.HighQuality;
                using var _ = new DisposableCollection();
                var path = new GraphicsPath();
                _.Add(path);

                var start_x = (float) Start.X;
                var start_y = (float) Start.Y;
                var width = End.X - Start.X;
                var height = End.Y - Start.Y;

                path.AddEllipse(start_x, start_y, width, height);

                //then the circle to make the inner hole... make it smaller  
                var new_width = width * fac;
                var new_height = width - 2 * new_width;
                var new_height_y = height - 2 * new_width;

                var new_x = Start.X + new_width;
                var new_y = Start.Y + new_width;

                path.AddEllipse(new_x, new_y, new_height, new_height_y);

                var brush = new PathGradientBrush(path);
                _.Add(brush);

                // Blend positions run from the path boundary (0) to the centre (1), and factors
                // mix from SurroundColors (0) to CenterColor (1). The ring is therefore c2 at its
                // edge, c1 a quarter of the way in, and c2 again from halfway on.
                var c_blend = new Blend();
                c_blend.Factors = new float[] {0.0f, 1.0f, 0.0f, 0.0f};
                c_blend.Positions = new float[] {0.0f, 0.25f, 0.5f, 1.0f};
                brush.Blend = c_blend;
                brush.CenterColor = c1;
                brush.SurroundColors = new Color[] {c2};

                g.FillPath(brush, path);
            }
            catch (Exception e)
            {
                // The error is traced and swallowed, so the caller's paint carries on.
                Tracing.ErrorTrace("DrawingUtil.DrawAnnulus(), Error: {0}", e);
            }
            finally
            {
                g.Restore(state);
            }
        }

        /// <summary>
        /// These four helpers forward to the Color extension methods of the same name.
        /// </summary>
        public static Color SetBrightness(Color c, float b)
        {
            return c.SetBrightness(b);
        }

        public static float GetBrightness(Color c)
        {
            return c.GetBrightness();
        }

        public static Color Darken(Color c, int amt)
        {
            return c.Darken(amt);
        }

        public static Color Lighten(Color c, int amt)
        {
            return c.Lighten(amt);
        }

        /// <summary>
        /// Returns opaque black or white, whichever stands out more against color;
        /// perceivedLightness is one minus the weighted luma. Example: (200,200,200) has luma 0.78
        /// and lightness 0.22, which is below 0.5, so the result is black. The input alpha is not
        /// used.
        /// </summary>
        public static Color ContrastingColor(Color color) {
            int contrastColor = 0;

            // Using the YIQ formula
            double perceivedLightness = 1 - (0.299 * color.R + 0.587 * color.G + 0.114 * color.B) / 255;

            // If the color is more than 50% bright then we should return black
            if (perceivedLightness < 0.5) contrastColor = 0; else contrastColor = 255;
            return Color.FromArgb(contrastColor, contrastColor, contrastColor);
        }

        /// <summary>
        /// Returns color unchanged unless its luma is within 0.2 of contrastto's. In that case each
        /// channel moves by 100, clamped to 0–255: it moves lighter when color's luma is below 0.5
        /// and darker otherwise, and color's alpha is kept. Example: (100,100,100) against
        /// (120,120,120) gives lumas 0.39 and 0.47, so the result is (200,200,200).
        /// </summary>
        public static Color ContrastingColor(Color color, Color contrastto) {
            
            Color newColor = color;
            // Using the YIQ formula
            double contrastLevel = (0.299 * contrastto.R + 0.587 * contrastto.G + 0.114 * contrastto.B) / 255;
            double colorLevel = (0.299 * color.R + 0.587 * color.G + 0.114 * color.B) / 255;

            if (Math.Abs(contrastLevel - colorLevel) < .2) {
                int contrastColorR = 0;
                int contrastColorG = 0;
                int contrastColorB = 0;

                if((1 - colorLevel) > 0.5) {
                    contrastColorR = Math.Min(255, color.R + 100);
                    contrastColorG = Math.Min(255, color.G + 100);
                    contrastColorB = Math.Min(255, color.B + 100);

                }
                else {
                    contrastColorR = Math.Max(0, color.R - 100);
                    contrastColorG = Math.Max(0, color.G - 100);
                    contrastColorB = Math.Max(0, color.B - 100);
                }
                newColor = Color.FromArgb(color.A, contrastColorR, contrastColorG, contrastColorB);
            }

            return newColor;
        }


        /// <summary>
        /// Paints a swatch in r using colour c. With the classic theme, a rounded rectangle (corner
        /// radius r.Height/3 by integer division, so 4 for a 12-px-high r) is filled from a white
        /// spot in the upper-left, placed 1/3.4 of the way across and down, out to c at the edge,
        /// then outlined in black. Otherwise r is filled flat.
        /// </summary>
        public static void DrawMarketModeIndicator(Graphics g, Rectangle r, Color c, bool classicTheme)
        {
            GraphicsState state = g.Save();
            try
            {
                using var _ = new DisposableCollection();
                g.SmoothingMode = SmoothingMode.HighQuality;
                if (classicTheme)
                {
                    GraphicsPath roundRectanglePath = CreateRoundedRectanglePath(r, r.Height / 3);
                    _.Add(roundRectanglePath);

                    PathGradientBrush pathGradientBrush = new PathGradientBrush(roundRectanglePath);
                    _.Add(pathGradientBrush);

                    pathGradientBrush.CenterPoint = new PointF(
                        r.Left + r.Width / 3.4f,
                        r.Top + r.Height / 3.4f);

                    pathGradientBrush.CenterColor = Color.White;
                    pathGradientBrush.SurroundColors = new[] { c };

                    g.FillPath(pathGradientBrush, roundRectanglePath);
                    g.DrawPath(Pens.Black, roundRectanglePath);
                }
                else
                {
                    SolidBrush brush = new SolidBrush(c);
                    _.Add(brush);

                    g.FillRectangle(brush, r);
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("DrawingUtil.DrawMarketModeIndicator(), Error: {0}", e);
            }
            finally
            {
                g.Restore(state);
            }
        }

        /// <summary>
        /// Draws one unwrapped line of text in a box measured from the text and padded 2 px wide
        /// and 3 px high, with the text centred in the box. Example: a 38x12 measurement becomes
        /// 40x15, and with BottomCenter at anchor (100,50) the box is (80,35,40,15), so the text
        /// sits just above the anchor.
        /// </summary>
        public static void DrawTextLabel(string label, Graphics g, Font font, Color color, Point anchorpt,
            AnchorAlignment alignment)
        {
            using var _ = new DisposableCollection();

            Brush fontbrush = new SolidBrush(color);
            _.Add(fontbrush);

            // The typographic format with NoWrap and an int.MaxValue width measures the text as
            // the single line that DrawString later renders with the same format.
            StringFormat fmt = new StringFormat(StringFormat.GenericTypographic);
            fmt.Trimming = StringTrimming.None;
            fmt.Alignment = StringAlignment.Center;
            fmt.LineAlignment = StringAlignment.Center;
            fmt.FormatFlags |= StringFormatFlags.NoWrap;
            _.Add(fmt);

            SizeF size = g.MeasureString(label, font, int.MaxValue, fmt);
            size = new SizeF(size.Width + 2, size.Height + 3);

            RectangleF layoutrect = new RectangleF(anchorpt.X, anchorpt.Y, size.Width, size.Height);

            if (alignment == AnchorAlignment.TopCenter)
            {
                layoutrect = new RectangleF(anchorpt.X - size.Width / 2, anchorpt.Y, size.Width, size.Height);
            }
            else if (alignment == AnchorAlignment.BottomCenter)
            {
                layoutrect = new RectangleF(anchorpt.X - size.Width / 2, anchorpt.Y - size.Height, size.Width,
                    size.Height);
            }
            else if (alignment == AnchorAlignment.MiddleLeft)
            {
                layoutrect = new RectangleF(anchorpt.X, anchorpt.Y - size.Height / 2, size.Width, size.Height);
            }
            else if (alignment == AnchorAlignment.MiddleRight)
            {
                layoutrect = new RectangleF(anchorpt.X - size.Width, anchorpt.Y - size.Height / 2, size.Width,
                    size.Height);
            }

            g.DrawString(label, font, fontbrush, layoutrect, fmt);
        }

        /// <summary>
        /// Draws a tag at height vpos near the left and/or right edge of plotrect and returns the
        /// tag boxes, left before right, without their pointed tips. Text and border use color. The
        /// fill is color lightened by 180 when its brightness is below 0.5, otherwise darkened by
        /// 90.
        /// </summary>
        public static RectangleF[] DrawPriceLabel(Graphics g, Font font, RectangleF plotrect, PriceLabelPosition labelpos,
            float vpos, string label, Color color)
        {
            List<RectangleF> bounds = new List<RectangleF>();
            using var _ = new DisposableCollection();
            var colorbrightness = color.GetBrightness();
            Color bordercolor = color;
            Color backcolor = colorbrightness < 0.50f ? Lighten(color, 180) : Darken(color, 90);
            Color fontcolor = color;

            Brush backbrush = new SolidBrush(backcolor);
            _.Add(backbrush);

            Brush fontbrush = new SolidBrush(fontcolor);
            _.Add(fontbrush);

            Pen borderpen = new Pen(bordercolor);
            _.Add(borderpen);

            Font datefont = font;
            StringFormat fmt = new StringFormat(StringFormat.GenericTypographic);
            fmt.Trimming = StringTrimming.None;
            fmt.Alignment = StringAlignment.Center;
            fmt.LineAlignment = StringAlignment.Center;
            fmt.FormatFlags |= StringFormatFlags.NoWrap;
            _.Add(fmt);

            string labelText = label;
            SizeF size = g.MeasureString(labelText, datefont, int.MaxValue, fmt);
            size = new SizeF(size.Width + 2, size.Height + 3);

            if (labelpos == PriceLabelPosition.Left || labelpos == PriceLabelPosition.Both)
            {
                // The box starts 10 px inside the left edge and is centred on vpos. Example: Left
                // 0, vpos 100 and size 40x15 give (10,92.5,40,15), with the tip at (5,100).
                float x = plotrect.Left + 10;
                RectangleF rect = new RectangleF(x, vpos - size.Height / 2, size.Width, size.Height);
                bounds.Add(rect);

                GraphicsPath datePath = new GraphicsPath();
                _.Add(datePath);
                datePath.AddLine(rect.Left - 5, vpos, rect.Left, rect.Top);
                datePath.AddLine(rect.Left, rect.Top, rect.Right, rect.Top);
                datePath.AddLine(rect.Right, rect.Top, rect.Right, rect.Bottom);
                datePath.AddLine(rect.Right, rect.Bottom, rect.Left, rect.Bottom);
                datePath.AddLine(rect.Left, rect.Bottom, rect.Left - 5, vpos);
                datePath.CloseFigure();
                g.FillPath(backbrush, datePath);
                g.DrawPath(borderpen, datePath);
                // The 2-px shift moves only the text, because the box was already added to bounds.
                rect.Offset(-2, 0);
                g.DrawString(labelText, datefont, fontbrush, rect, fmt);
            }

            if (labelpos == PriceLabelPosition.Right || labelpos == PriceLabelPosition.Both)
            {
                // This mirrors the left tag: the box ends 10 px inside the right edge and the tip
                // points 5 px out to the right at (rect.Right+5, vpos), with the text nudged 1 px
                // right.
                float x = plotrect.Right - size.Width - 10;
                RectangleF rect = new RectangleF(x, vpos - size.Height / 2, size.Width, size.Height);
                bounds.Add(rect);

                GraphicsPath datePath = new GraphicsPath();
                _.Add(datePath);
                datePath.AddLine(rect.Right + 5, vpos, rect.Right, rect.Bottom);
                datePath.AddLine(rect.Right, rect.Bottom, rect.Left, rect.Bottom);
                datePath.AddLine(rect.Left, rect.Bottom, rect.Left, rect.Top);
                datePath.AddLine(rect.Left, rect.Top, rect.Right, rect.Top);
                datePath.AddLine(rect.Right, rect.Top, rect.Right + 5, vpos);
                g.FillPath(backbrush, datePath);
                g.DrawPath(borderpen, datePath);
                rect.Offset(1, 0);
                g.DrawString(labelText, datefont, fontbrush, rect, fmt);
            }

            return bounds.ToArray();
        }

        /// <summary>
        /// Draws a filled triangle inside arrowrect in colour c. Opening and Closing use the rect
        /// moved 4 px down and made 6 px shorter. POC uses a band at least 7 px tall centred on the
        /// rect's vertical middle. Nothing is drawn when the resulting height is zero or less, and
        /// the Graphics state is restored before every return.
        /// </summary>
        internal static void DrawIndicatorArrow(Graphics g, RectangleF arrowrect, Color c,
            IndicatorArrowType arrowtype)
        {
            GraphicsState state = g.Save();

            g.SmoothingMode = SmoothingMode.AntiAlias;
            Rectangle boundingrect = Rectangle.Round(arrowrect);
            if (arrowtype == IndicatorArrowType.POC)
            {
                // Example: an arrowrect 10 high at Top 20 gives 4, raised to the 7-px minimum; py
                // is 25, so the band starts at Y 21 with height 7.
                float height = Math.Max(7, boundingrect.Height - 6);
                float py = (float) Math.Ceiling(arrowrect.Top + arrowrect.Height / 2);
                boundingrect = new Rectangle(boundingrect.X, (int) (py - height / 2), boundingrect.Width, (int) height);
            }
            else
            {
                boundingrect = new Rectangle(boundingrect.X, boundingrect.Y + 4, boundingrect.Width,
                    boundingrect.Height - 6);
            }

            // This return comes before the try/finally, so it restores the state itself.
            if (boundingrect.Height <= 0)
            {
                g.Restore(state);
                return;
            }

            try
            {
                using var _ = new DisposableCollection();

                Pen borderpen = new Pen(c);
                _.Add(borderpen);

                Brush fill = new SolidBrush(c);
                _.Add(fill);

                GraphicsPath path = new GraphicsPath();
                _.Add(path);

                if (arrowtype == IndicatorArrowType.Closing)
                {
                    // An even height loses its top row so the triangle is symmetric about a
                    // whole-pixel middle row. Example: height 10 at Y 24 becomes 9 at Y 25, giving
                    // middle 29, bottom 33 and width ceil(4.5)-1 = 4.
                    if (boundingrect.Height % 2 == 0)
                    {
                        boundingrect.Height -= 1;
                        boundingrect.Y += 1;
                    }

                    var top = boundingrect.Top;
                    var middle = boundingrect.Top + (int) Math.Floor(boundingrect.Height / 2f);
                    var bottom = boundingrect.Bottom - 1;
                    var left = boundingrect.Right - (int) (Math.Ceiling(boundingrect.Height / 2d) - 1);
                    var right = boundingrect.Right;

                    // With the tip at (left, middle) and the vertical side on the right edge, the
                    // triangle points left.
                    path.AddLine(left, middle, right, top);
                    path.AddLine(right, top, right, bottom);
                    path.CloseAllFigures();

                    g.FillPath(fill, path);
                    g.DrawPath(borderpen, path);
                }
                else if (arrowtype == IndicatorArrowType.Opening)
                {
                    if (boundingrect.Height % 2 == 0)
                    {
                        boundingrect.Height -= 1;
                        boundingrect.Y += 1;
                    }

                    var top = boundingrect.Top;
                    var middle = boundingrect.Top + (int) Math.Floor(boundingrect.Height / 2f);
                    var bottom = boundingrect.Bottom - 1;
                    var left = boundingrect.Left;
                    var right = left + (int) (Math.Ceiling(boundingrect.Height / 2d) - 1);

                    // With the vertical side on the left edge and the tip at (right, middle), the
                    // triangle points right.
                    path.AddLine(left, top, right, middle);
                    path.AddLine(right, middle, left, bottom);
                    path.CloseAllFigures();

                    g.FillPath(fill, path);
                    g.DrawPath(borderpen, path);
                }
                else if (arrowtype == IndicatorArrowType.POC)
                {
                    if (boundingrect.Height % 2 == 0)
                    {
                        boundingrect.Height -= 1;
                        boundingrect.Y += 1;
                    }

                    var top = boundingrect.Top;
                    var middle = boundingrect.Top + (int) Math.Floor(boundingrect.Height / 2f);
                    var bottom = boundingrect.Bottom - 1;
                    // This is the Opening shape centred horizontally: a 7-px height gives width 3,
                    // which in a 20-px-wide rect puts left at X+8.
                    var width = (int) (Math.Ceiling(boundingrect.Height / 2f) - 1);
                    var left = boundingrect.Left + (boundingrect.Width - width) / 2;
                    var right = left + width;

                    path.AddLine(left, top, right, middle);
                    path.AddLine(right, middle, left, bottom);
                    path.CloseAllFigures();

                    g.FillPath(fill, path);
                    g.DrawPath(borderpen, path);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("DrawingUtil.DrawIndicatorArrow(), Error rendering arrow: {0}", ex);
            }
            finally
            {
                g.Restore(state);
            }
        }
    }
}
