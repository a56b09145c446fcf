/*
 * Measures and draws one markup word with plain GDI+ calls, using a typographic string format that
 * counts trailing spaces and never wraps. MeasureWord stores the word's metrics, and PaintWord
 * uses the stored width and height as the box it fills and draws into, so a word must be measured
 * before it is painted.
 */
using System.Drawing;
using DALLEDEX.T4Grid.Drawing;

namespace DALLEDEX.T4Grid.TextRendering
{
    /// <summary>
    /// Measures and draws markup words with GDI+ where there is no gdi32/user32 (Mono on Linux):
    /// the same metrics as the GDI path (height, width with and without the trailing space, ascent).
    /// </summary>
    internal static class ManagedText
    {
        private static StringFormat Format()
        {
            // Cloned because GenericTypographic is a shared instance, and setting flags on it
            // would change it for every user; MeasureTrailingSpaces makes "ab " measure wider than
            // "ab".
            StringFormat format = (StringFormat)StringFormat.GenericTypographic.Clone();
            format.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces | StringFormatFlags.NoWrap;
            return format;
        }

        public static void MeasureWord(PaintArgs p, Word word)
        {
            using (Font font = word.Style.GetFont(p.BaseFont))
            using (StringFormat format = Format())
            {
                Graphics g = p.Graphics;
                string text = word.Text;
                SizeF size = g.MeasureString(text, font, int.MaxValue, format);
                int width = (int)System.Math.Ceiling(size.Width);
                // Pre words keep their trailing spaces in both widths; other words are measured a
                // second time with trailing whitespace removed.
                int trimwidth = word.IsPre ? width : (int)System.Math.Ceiling(g.MeasureString(text.TrimEnd(), font, int.MaxValue, format).Width);
                int height = (int)System.Math.Ceiling(System.Math.Max(size.Height, font.GetHeight(g)));
                FontFamily family = font.FontFamily;
                // Scales the font's pixel height by the design-unit ratio: height 15, cell ascent
                // 1800 and line spacing 2400 give 11.25, stored as 11.
                float ascent = font.GetHeight(g) * family.GetCellAscent(font.Style) / family.GetLineSpacing(font.Style);
                word.Metrics = new WordMetrics(height, width, trimwidth, (int)System.Math.Round(ascent));
            }
        }

        public static void PaintWord(PaintArgs p, Word word, Point pos)
        {
            Graphics g = p.Graphics;
            WordMetrics m = word.Metrics;
            Rectangle rect = new Rectangle(pos.X, pos.Y, m.Width, m.Height);
            using (Font font = word.Style.GetFont(p.BaseFont))
            using (StringFormat format = Format())
            using (Brush back = new SolidBrush(word.Style.BackColor))
            using (Brush fore = new SolidBrush(word.Style.ForeColor))
            {
                g.FillRectangle(back, rect);
                g.DrawString(word.Text, font, fore, rect, format);
            }
        }
    }
}
