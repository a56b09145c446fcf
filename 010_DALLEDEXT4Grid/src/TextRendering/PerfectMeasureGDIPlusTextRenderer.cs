/*
 * Measures and draws text with GDI+, measuring under the anti-aliased rendering hint. Each
 * measurement saves the Graphics state, sets the hint, and restores the state afterwards, so the
 * caller's Graphics keeps its own hint. Drawing uses whatever hint the caller has set.
 */
using System.Drawing;
using System.Drawing.Text;


using DALLEDEX.T4Grid.WinAPI;


namespace DALLEDEX.T4Grid.TextRendering
{
    ///<summary>
    /// A text renderer that uses anti-aliased rendering and
    /// measures text using "MeasureString".
    ///</summary>
    internal class PerfectMeasureGDIPlusTextRenderer : ITextRenderer
    {
        #region ITextRenderer Members

        public TextRenderMode TextRenderMode
        {
            get { return TextRenderMode.PerfectMeasureGDIPlus; }
        }

        public SizeF MeasureString(Graphics g, string s, Font font, StringFormat format)
        {
            // Use the anti-aliased text rendering hint
            System.Drawing.Drawing2D.GraphicsState gs = g.Save();
            g.TextRenderingHint = TextRenderingHint.AntiAlias;

            // Passing int.MaxValue as the width lays the text out with no practical width limit.
            SizeF size = g.MeasureString(s, font, int.MaxValue, format);

            g.Restore(gs);
            return size;
        }

        public SizeF MeasureString(Graphics g, string s, Font font, int width, StringFormat format)
        {
            // Use the anti-aliased text rendering hint
            System.Drawing.Drawing2D.GraphicsState gs = g.Save();
            g.TextRenderingHint = TextRenderingHint.AntiAlias;

            // Same measurement as above, but wrapped to the given width.
            SizeF size = g.MeasureString(s, font, width, format);

            g.Restore(gs);
            return size;
        }

        public void DrawString(Graphics g, string s, Font font, Color foreColor, Color backColor, Rectangle layoutRectangle, StringFormat format)
        {
            // Create a brush
            using (Brush brush = new SolidBrush(foreColor))
            {
                // Draw string
                g.DrawString(s, font, brush, layoutRectangle, format);
            }
        }
        #endregion
    }
}
