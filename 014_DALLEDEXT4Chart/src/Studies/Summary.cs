/*
 * Represents one study legend entry, which is text with an optional small icon and colors. It can
 * measure itself and paint either as plain GDI+ text (Paint) or as markup over a translucent white
 * backing (Paint_Markup). Each paint call builds a fresh icon bitmap through GetIcon, places it
 * left of the text, and disposes the icon, brushes and string formats through a
 * DisposableCollection before returning. TextAlign selects whether the icon and text start at the
 * left edge of the plot rectangle or end at its right edge. GetIcon draws each icon shape on a
 * fixed 9x9 grid.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Chart.TextRendering;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.TextRendering;

namespace DALLEDEX.T4Chart.Studies {
	/// <summary>
	/// Provides a way to simply draw a study summary on a chart.
	/// </summary>
    internal class Summary {
        /// <summary>
        /// With only text, IconType stays Empty and Color1 stays Color.Empty. Paint then uses the
        /// caller's brush and still reserves space for a blank, transparent icon square.
        /// </summary>
        public Summary(string text) {
            SummaryText = text;
        }

        public Summary(SummaryIcon icon, string text) {
            IconType = icon;
            SummaryText = text;
        }

        public Summary(SummaryIcon icon, string text, Color color) {
            IconType = icon;
            SummaryText = text;
            Color1 = color;
        }

        public Summary(SummaryIcon icon, string text, Color color, TextAlignment alignment) {
            IconType = icon;
            SummaryText = text;
            Color1 = color;
            TextAlign = alignment;
        }

        public Summary(SummaryIcon icon, string text, Color color1, Color color2) {
            IconType = icon;
            SummaryText = text;
            Color1 = color1;
            Color2 = color2;
        }

        /// <summary>
        /// A shared instance with an Empty icon and empty text; painting it draws no glyph but
        /// still returns a line height.
        /// </summary>
        public static readonly Summary Empty = new Summary(SummaryIcon.Empty, string.Empty);

        /// <summary>
        /// Only Left and Right have painting branches in Paint and Paint_Markup.
        /// </summary>
        public enum TextAlignment {
            Left = 0,
            Center = 1,
            Right = 2,
        }

        /// <summary>
        /// Set only by the constructors; Empty still produces a transparent icon bitmap that takes
        /// up width, whereas None produces no icon at all.
        /// </summary>
        public SummaryIcon IconType { get; } = SummaryIcon.Empty;

        /// <summary>
        /// Main foreground color for the summary.
        /// </summary>
        public Color Color1 { get; } = Color.Empty;

        /// <summary>
        /// A secondary color to use in the rendering of the summary.
        /// </summary>
        private Color Color2 { get; } = Color.Empty;

        ///<summary>
        /// Sets whether to use the specified icon color or color 1.  Color 1
        /// normally represents the color of the associated study lines.
        ///</summary>
        public Color IconColor { get; set; } = Color.Empty;

        /// <summary>
        /// Sets the alignment for text in this summary.
        /// </summary>
        public TextAlignment TextAlign { get; set; } = TextAlignment.Left;
        /// <summary>
        /// The string of text that the summary printing routines are asked to draw.
        /// </summary>
        public string SummaryText { get; }

        /// <summary>
        /// Calculates the size that would be required to render this summary within the rect.
        /// </summary>
        public SizeF GetRenderSize(Graphics g, RectangleF plotrect, Font defaulfont, bool classicTheme)
        {
            // The icon size comes from the plot height minus 2. For example, a plot height of 14
            // asks for a 12x12 icon, which adds 12+4=16 to the width. The result width is 16 +
            // measured text width + 2, and the height is always font height + 2, whatever the plot
            // height is.
            using (DisposableCollection resources = new DisposableCollection())
            {
                Font resolvedFont = defaulfont;
                StringFormat formatter = new StringFormat(StringFormat.GenericTypographic)
                {
                    Trimming = StringTrimming.None,
                    Alignment = StringAlignment.Near,
                    LineAlignment = StringAlignment.Center
                };
                formatter.FormatFlags |= StringFormatFlags.NoWrap;
                resources.Add(formatter);
                float icowidth=0;
                // IconColor, when set, overrides Color1 for the icon only. An IconType of None
                // returns null, so no icon width is added.
                Image icon=GetIcon(IconType,IconColor!=Color.Empty?IconColor:Color1,classicTheme, new System.Drawing.Size((int)(plotrect.Height)-2, (int)(plotrect.Height)-2));
                if(icon!=null) {
                    resources.Add(icon);
                    icowidth=icon.Width+4;
                }
                // A width limit of int.MaxValue together with NoWrap measures the whole text as
                // one unwrapped line. GenericTypographic leaves out GDI+ padding, which keeps this
                // measurement close to what DrawString draws with the same format.
                SizeF measuresize=g.MeasureString(SummaryText, resolvedFont, int.MaxValue, formatter);
                return new SizeF(icowidth+measuresize.Width+2,resolvedFont.Height+2);
            }
        }

        /// <summary>
        /// Draws the icon and text into plotrect and returns a Size whose width is 0 and whose
        /// height is font height + 2, so callers can use it to step down to the next summary line.
        /// </summary>
        public Size Paint(Graphics g, RectangleF plotrect, Brush defaultbrush, Font defaulfont, bool classicTheme)
        {
            using (DisposableCollection resources = new DisposableCollection())
            {
                // The caller's brush is used as given and is not added to resources, so it is not
                // disposed here. A brush created from Color1 is disposed with the other resources.
                Brush brushForText = defaultbrush;
                Font resolvedFont = defaulfont;

                if (Color1 != Color.Empty)
                {
                    brushForText = new SolidBrush(Color1);
                    resources.Add(brushForText);
                }

                StringFormat formatter = new StringFormat(StringFormat.GenericTypographic)
                {
                    Trimming = StringTrimming.None,
                    Alignment = StringAlignment.Near,
                    LineAlignment = StringAlignment.Center
                };
                formatter.FormatFlags |= StringFormatFlags.NoWrap;
                resources.Add(formatter);
                float icowidth = 0;
                Image icon = GetIcon(IconType, IconColor != Color.Empty ? IconColor : Color1, classicTheme,
                                     new Size((int) (plotrect.Height) - 2, (int) (plotrect.Height) - 2));
                if (icon != null)
                {
                    resources.Add(icon);
                    icowidth = icon.Width;
                }

                // Text starts 2 pixels after the icon. For example, with X=10, width 200, height
                // 14 and a 12-pixel icon, the text box is X=24 and width 186.
                RectangleF iconstringrect = new RectangleF(plotrect.X + icowidth + 2, plotrect.Y, plotrect.Width - icowidth - 2, plotrect.Height);

                // The result is used only by the Right branch, which needs the real text width to
                // anchor the text at plotrect.Right.
                var stringrect = g.MeasureString(SummaryText, resolvedFont, (int)iconstringrect.Width, formatter);
                if (TextAlign == TextAlignment.Left)
                {
                    if (icon != null)
                    {
                        // Centers the icon vertically in the row. With Y=0, height 14 and a
                        // 12-pixel icon, the icon is drawn at Y=1.
                        Point location = new Point((int)plotrect.X, (int)(iconstringrect.Y + iconstringrect.Height / 2f - icon.Height / 2f));

                        g.DrawImageUnscaled(icon, location);
                    }

                    g.DrawString(SummaryText, resolvedFont, brushForText, iconstringrect, formatter);
                }
                else if (TextAlign == TextAlignment.Right)
                {
                    // For right alignment, the text box ends at plotrect.Right and is its measured
                    // width + 2 wide. The icon is drawn icowidth + 2 pixels to the left of the
                    // text's left edge.
                    iconstringrect = new RectangleF(plotrect.Right - stringrect.Width - icowidth - 2, plotrect.Y, stringrect.Width + icowidth + 2, plotrect.Height);
                    RectangleF textrect = new RectangleF(plotrect.Right - stringrect.Width, plotrect.Y, stringrect.Width + 2, plotrect.Height);

                    if (icon != null)
                    {
                        Point location = new Point((int)(textrect.Left - icowidth - 2), (int)(textrect.Y + textrect.Height / 2f - icon.Height / 2f));

                        g.DrawImageUnscaled(icon, location);
                    }

                    g.DrawString(SummaryText, resolvedFont, brushForText, textrect, formatter);
                }
                // The returned width is always 0; only the height is meaningful to callers.
                return new Size(0, resolvedFont.Height + 2);
            }
        }

        /// <summary>
        /// Paints SummaryText as markup. The text color is Color1, or else the caller's brush color
        /// if that brush is a SolidBrush, or else black. The icon here uses the default 9x9 size
        /// and Color1, without checking IconColor. The method returns the ceiling of the measured
        /// markup size, or Size.Empty when TextAlign is neither Left nor Right.
        /// </summary>
        public Size Paint_Markup(Graphics g, RectangleF plotrect, Brush defaultbrush, Font defaultfont, bool classicTheme)
        {
            Size result = Size.Empty;

            using (DisposableCollection resources = new DisposableCollection())
            {
                MarkupPainter painter = new MarkupPainter(SummaryText, defaultfont, Color.Transparent,
                    Color1 != Color.Empty ? Color1 : ((defaultbrush as SolidBrush)?.Color ?? Color.Black), Color.Blue, Color.Yellow);
                // The backing fill is white at alpha 175 out of 255, which keeps text readable
                // over chart content.
                Brush backgroundBrush = new SolidBrush(Color.FromArgb(175, 255, 255, 255));
                float xpos = plotrect.X + 4;
                float ypos = plotrect.Y + 3;
                float icowidth = 0;
                // Without a size argument, GetIcon falls back to a 9x9 icon, regardless of the
                // plot height.
                Image icon = GetIcon(IconType, Color1, classicTheme);
                if (icon != null)
                {
                    resources.Add(icon);
                    icowidth = icon.Width;
                }
                RectangleF iconmarkuprect = new RectangleF(plotrect.X + icowidth + 2, plotrect.Y, plotrect.Width - icowidth - 2, plotrect.Height);
                
                // The markup is measured inside the rectangle that starts after the icon, so the
                // available width already excludes the icon.
                SizeF textmeasure=(SizeF)painter.Meaure(g, Rectangle.Round(iconmarkuprect), out int minNoWrapWidth);
                if (TextAlign == TextAlignment.Left)
                {
                    // The backing fill starts 2 pixels left of plotrect and is text width + icon
                    // width + 6 wide, so it covers the icon, the gap and the text.
                    g.FillRectangle(backgroundBrush, new RectangleF(plotrect.X - 2, iconmarkuprect.Y - 1, textmeasure.Width + icowidth + 6, iconmarkuprect.Height));
                    if (icon != null)
                    {

                        Point location = new Point((int)plotrect.X, (int)(iconmarkuprect.Y + iconmarkuprect.Height / 2f - icon.Height / 2f));

                        g.DrawImageUnscaled(icon, location);
                    }

                    painter.Paint(g, Rectangle.Round(iconmarkuprect), Point.Empty);
                    result = Size.Ceiling(textmeasure);
                }
                else if (TextAlign == TextAlignment.Right)
                {
                    // For right alignment, the backing rectangle ends 2 pixels past
                    // plotrect.Right, starts textwidth + icowidth to its left, and is raised 1
                    // pixel. The markup is then painted in a box anchored at the right edge.
                    iconmarkuprect=new RectangleF(plotrect.Right-textmeasure.Width-icowidth,plotrect.Y - 1,textmeasure.Width+icowidth+2, plotrect.Height);
                    RectangleF textrect = new RectangleF(plotrect.Right-textmeasure.Width,plotrect.Y,textmeasure.Width+2, plotrect.Height);
                    
                    g.FillRectangle(backgroundBrush, iconmarkuprect);
                    if (icon != null)
                    {
                        Point location = new Point((int)(textrect.Left - icowidth - 2), (int)(textrect.Y + textrect.Height / 2f - icon.Height / 2f));
                        g.DrawImageUnscaled(icon, location);
                    }

                    painter.Paint(g, Rectangle.Round(textrect), Point.Empty);
                    result = Size.Ceiling(textmeasure);
                }
            }
            return result;
        }
        /// <summary>
        /// Returns a new square bitmap that the caller owns and must dispose, or null for
        /// SummaryIcon.None. Only Line and MarketStateIndicator use the color c. The other shapes
        /// draw in fixed colors on 0–8 coordinates, so at larger sizes they stay in the top-left
        /// 9x9 area.
        /// </summary>
        public static Image GetIcon(SummaryIcon icotype, Color c, bool classicTheme, Size size = default(Size))
        {
            // Do not allow the icon to be rendered larger, non-square.
            if (size.IsEmpty)
            {
                // A 0x0 request falls back to 9x9. This happens, for example, when Paint is given
                // a plot height of 2, because the requested size is 2-2=0 on each side.
                size = new Size(9, 9);
            }

            // The icon is forced square using the smaller side. For example, 20x12 becomes 12x12.
            size = new Size(Math.Min(size.Width, size.Height), Math.Min(size.Width, size.Height));

            Image bmp = new Bitmap(size.Width, size.Height);
            using (DisposableCollection resources = new DisposableCollection())
            {
                // The Graphics object is disposed with resources before the bitmap is returned;
                // all drawing is finished by then.
                Graphics g = Graphics.FromImage(bmp);
                resources.Add(g);
                g.Clear(Color.Transparent);

                switch (icotype)
                {
                    // Returning null tells the paint methods to reserve no icon width.
                    case SummaryIcon.None:
                        size = new Size(0, 0);
                        bmp = null;
                        break;
                    case SummaryIcon.Empty:
                        break;
                    // Draws one horizontal stroke in color c across the full width at half height.
                    case SummaryIcon.Line:
                        {
                            Pen p = new Pen(c);
                            resources.Add(p);
                            g.DrawLine(p, 0, bmp.Height / 2, bmp.Width, bmp.Height / 2);
                            break;
                        }
                    // Draws a three-step stair outline, filled light gray and outlined in black.
                    case SummaryIcon.Bar:
                        {
                            Pen p = Pens.Black;
                            Brush b = Brushes.LightGray;
                            GraphicsPath path = new GraphicsPath(FillMode.Winding);
                            resources.Add(path);
                            path.AddLine(1, 8, 1, 5);
                            path.AddLine(1, 5, 3, 5);
                            path.AddLine(3, 5, 3, 8);
                            path.AddLine(3, 8, 3, 1);
                            path.AddLine(3, 1, 5, 1);
                            path.AddLine(5, 1, 5, 8);
                            path.AddLine(5, 8, 5, 3);
                            path.AddLine(5, 3, 7, 3);
                            path.AddLine(7, 3, 7, 8);
                            path.CloseFigure();
                            g.FillPath(b, path);
                            g.DrawPath(p, path);
                            break;
                        }
                    case SummaryIcon.Area:
                        {
                            Pen p = Pens.Black;
                            Brush b = Brushes.LightGray;
                            GraphicsPath path = new GraphicsPath(FillMode.Winding);
                            resources.Add(path);
                            path.AddLine(0, 8, 4, 1);
                            path.AddLine(4, 1, 6, 6);
                            path.AddLine(6, 6, 8, 3);
                            path.AddLine(8, 3, 8, 8);
                            path.CloseFigure();
                            g.FillPath(b, path);
                            g.DrawPath(p, path);
                            break;
                        }
                    // Calling StartFigure before each segment keeps the strokes from joining into
                    // one polyline. This gives three separate bars with their side ticks.
                    case SummaryIcon.PriceOHLC:
                        {
                            Pen p = Pens.Black;
                            GraphicsPath path = new GraphicsPath();
                            resources.Add(path);
                            path.StartFigure();
                            path.AddLine(1, 0, 1, 6);
                            path.StartFigure();
                            path.AddLine(0, 2, 1, 2);
                            path.StartFigure();
                            path.AddLine(1, 5, 2, 5);
                            path.StartFigure();
                            path.AddLine(4, 3, 4, 8);
                            path.StartFigure();
                            path.AddLine(3, 7, 5, 7);
                            path.StartFigure();
                            path.AddLine(7, 1, 7, 7);
                            path.StartFigure();
                            path.AddLine(6, 5, 7, 5);
                            path.StartFigure();
                            path.AddLine(7, 3, 8, 3);
                            g.DrawPath(p, path);
                            break;
                        }
                    case SummaryIcon.PriceLine:
                        {
                            Pen p = Pens.Black;
                            GraphicsPath path = new GraphicsPath();
                            resources.Add(path);
                            path.AddLine(0, 8, 3, 3);
                            path.AddLine(3, 3, 4, 6);
                            path.AddLine(4, 6, 7, 0);
                            g.DrawPath(p, path);
                            break;
                        }
                    // The rectangles are candle bodies and the separate vertical lines are the
                    // wicks above and below them. Winding fill mode fills each body.
                    case SummaryIcon.PriceCandleStick:
                        {
                            Pen p = Pens.Black;
                            Brush b = Brushes.LightGray;
                            GraphicsPath path = new GraphicsPath(FillMode.Winding);
                            resources.Add(path);
                            path.StartFigure();
                            path.AddRectangle(new Rectangle(0, 4, 2, 3));
                            path.StartFigure();
                            path.AddLine(1, 1, 1, 4);
                            path.StartFigure();
                            path.AddLine(1, 7, 1, 8);
                            path.StartFigure();
                            path.AddRectangle(new Rectangle(3, 2, 2, 1));
                            path.StartFigure();
                            path.AddLine(4, 0, 4, 2);
                            path.StartFigure();
                            path.AddLine(4, 3, 4, 5);
                            path.StartFigure();
                            path.AddRectangle(new Rectangle(6, 5, 2, 2));
                            path.StartFigure();
                            path.AddLine(7, 1, 7, 5);
                            path.StartFigure();
                            path.AddLine(7, 7, 7, 8);
                            g.FillPath(b, path);
                            g.DrawPath(p, path);
                            break;
                        }
                    case SummaryIcon.PriceHLC:
                        {
                            Pen p = Pens.Black;
                            GraphicsPath path = new GraphicsPath();
                            resources.Add(path);
                            path.StartFigure();
                            path.AddLine(1, 0, 1, 6);
                            path.StartFigure();
                            path.AddLine(0, 2, 2, 2);
                            path.StartFigure();
                            path.AddLine(4, 3, 4, 8);
                            path.StartFigure();
                            path.AddLine(3, 7, 5, 7);
                            path.StartFigure();
                            path.AddLine(7, 1, 7, 7);
                            path.StartFigure();
                            path.AddLine(6, 3, 8, 3);
                            g.DrawPath(p, path);
                            break;
                        }
                    // Draws an arrow pointing up, outlined and filled in blue; NetChgDown below
                    // draws the mirrored arrow in red.
                    case SummaryIcon.NetChgUp:
                        {
                            GraphicsPath graphicspath = new GraphicsPath();
                            resources.Add(graphicspath);
                            graphicspath.StartFigure();
                            graphicspath.AddLine(4, 0, 8, 4);
                            graphicspath.AddLine(8, 4, 5, 4);
                            graphicspath.AddLine(5, 4, 5, 8);
                            graphicspath.AddLine(5, 8, 3, 8);
                            graphicspath.AddLine(3, 8, 3, 4);
                            graphicspath.AddLine(3, 4, 0, 4);
                            graphicspath.CloseFigure();
                            g.DrawPath(Pens.Blue, graphicspath);
                            g.FillPath(Brushes.Blue, graphicspath);
                            break;
                        }
                    case SummaryIcon.NetChgDown:
                        {
                            GraphicsPath graphicspath = new GraphicsPath();
                            resources.Add(graphicspath);
                            graphicspath.StartFigure();
                            graphicspath.AddLine(3, 0, 5, 0);
                            graphicspath.AddLine(5, 0, 5, 4);
                            graphicspath.AddLine(5, 4, 8, 4);
                            graphicspath.AddLine(8, 4, 4, 8);
                            graphicspath.AddLine(4, 8, 0, 4);
                            graphicspath.AddLine(0, 4, 3, 4);
                            graphicspath.CloseFigure();
                            g.DrawPath(Pens.Red, graphicspath);
                            g.FillPath(Brushes.Red, graphicspath);
                            break;
                        }
                    // PixelOffsetMode None keeps the one-pixel outlines on whole pixels. Three
                    // overlapping bars step down from right to left, and the pen created here is
                    // disposed directly rather than through resources.
                    case SummaryIcon.HistBars:
                        {
                            g.PixelOffsetMode = PixelOffsetMode.None;
                            Pen linepen = new Pen(Color.Black, 1);
                            Brush brush = Brushes.LightGray;

                            Rectangle rect = new Rectangle(4, 0, 4, 6);

                            g.FillRectangle(brush, rect);
                            g.DrawRectangle(linepen, rect);

                            rect = new Rectangle(2, 2, 4, 5);

                            g.FillRectangle(brush, rect);
                            g.DrawRectangle(linepen, rect);

                            rect = new Rectangle(0, 4, 4, 4);

                            g.FillRectangle(brush, rect);
                            g.DrawRectangle(linepen, rect);

                            linepen.Dispose();

                            break;
                        }
                    // The marker side is min(max(7, w-5), max(7, h-5)). For example, a 12x12 icon
                    // gives 7 and a 20x20 icon gives 15. The marker is centered in the bitmap with
                    // its bottom row left out, then drawn with color c and the theme flag.
                    case SummaryIcon.MarketStateIndicator:
                        {
                            int sz = Math.Min(Math.Max(7, size.Width - 5), Math.Max(7, size.Height - 5));
                            Rectangle rect = new Rectangle(0, 0, sz, sz);
                            rect = Geometry.CenterRect(rect, new Rectangle(0, 0, bmp.Width, bmp.Height - 1));
                            DrawingUtil.DrawMarketModeIndicator(g, rect, c, classicTheme);
                            break;
                        }
                }
            }
            return bmp;
        }
    }
}
