using System;
using System.Drawing;
using System.Drawing.Text;


using DALLEDEX.T4Grid.WinAPI;

namespace DALLEDEX.T4Grid.TextRendering
{
    ///<summary>
    /// A text renderer that measures and draws text through GDI.
    ///</summary>
    internal class PerfectMeasureGDITextRenderer : ITextRenderer
    {
        // Where there is no gdi32 (Mono on Linux) the text is measured and drawn with GDI+.
        private readonly PerfectMeasureGDIPlusTextRenderer mManaged = new PerfectMeasureGDIPlusTextRenderer();

        #region ITextRenderer Members

        public TextRenderMode TextRenderMode
        {
            // Fixed mode value that identifies this renderer as the GDI-based one.
            get { return TextRenderMode.PerfectMeasureGDI; }
        }

        public SizeF MeasureString(Graphics g, string s, Font font, StringFormat format)
        {
            if (!User32.IsWindows)
                return mManaged.MeasureString(g, s, font, format);
            // Get DC and HFONT for the graphics
            IntPtr hdc = g.GetHdc();
            IntPtr hfont = font.ToHfont();

            // Set font to the DC
            IntPtr oldFont = Gdi32.SelectObject(hdc, hfont);
            // Measure string using GetTextExtentPoint32
            Gdi32.SIZE size;
            // The extent covers the whole string on one line with no wrapping, and the format
            // argument has no effect on the result.
            Gdi32.GetTextExtentPoint32A(hdc, s, s.Length, out size);

            // GDI returns whole device units, so the size has no fractional part, unlike the
            // managed measurement.
            SizeF result = new SizeF(size.cx, size.cy);

            // Restore the DC
            Gdi32.SelectObject(hdc, oldFont);
            // The HFONT made by ToHfont belongs to this method and must be deleted, but only after
            // the old font is selected back in, or GDI would be deleting an object still selected
            // into the DC.
            Gdi32.DeleteObject(hfont);

            // The HDC must be released before the Graphics object is used again; managed drawing
            // calls fail while it is held.
            g.ReleaseHdc(hdc);

            return result;
        }

        /// <summary>
        /// The width argument is ignored here, so the result is the same single-line extent as the
        /// overload without a width.
        /// </summary>
        public SizeF MeasureString(Graphics g, string s, Font font, int width, StringFormat format)
        {
            if (!User32.IsWindows)
                return mManaged.MeasureString(g, s, font, width, format);
            // Get DC and HFONT for the graphics
            IntPtr hdc = g.GetHdc();
            IntPtr hfont = font.ToHfont();

            // Set font to the DC
            IntPtr oldFont = Gdi32.SelectObject(hdc, hfont);

            // Measure string using GetTextExtentPoint32
            Gdi32.SIZE size;
            Gdi32.GetTextExtentPoint32A(hdc, s, s.Length, out size);

            SizeF result = new SizeF(size.cx, size.cy);

            // Restore the DC
            Gdi32.SelectObject(hdc, oldFont);
            Gdi32.DeleteObject(hfont);

            g.ReleaseHdc(hdc);

            return result;
        }

        public void DrawString(Graphics g, string s, Font font, Color foreColor, Color backColor, Rectangle layoutRectangle, StringFormat format)
        {
            if (!User32.IsWindows)
            {
                mManaged.DrawString(g, s, font, foreColor, backColor, layoutRectangle, format);
                return;
            }
            // Get DC and HFONT for the graphics
            IntPtr hdc = g.GetHdc();
            IntPtr hfont = font.ToHfont();

            // Set font to the DC
            IntPtr oldFont = Gdi32.SelectObject(hdc, hfont);

            // Calculate vertical adjustment
            int ascent = DrawUtil.GetOutlineMetrics(hdc, font).otmTextMetrics.tmAscent;

            // The offset comes out as ascent minus ascent, which is always zero, so text starts
            // exactly at the top of the layout rectangle.
            int vertAdjust = ascent;

            // Draw text
            Point textLocation = new Point(layoutRectangle.X, layoutRectangle.Top);
            textLocation.Offset(0, vertAdjust - ascent);

            uint oldfore = Gdi32.SetTextColor(hdc, (uint)ColorTranslator.ToWin32(foreColor));
            uint oldBack = Gdi32.SetBkColor(hdc, (uint)ColorTranslator.ToWin32(backColor));

            // Because the extent is unbounded, text is never clipped to the layout rectangle's
            // width or height, and the format argument is not applied.
            Rectangle extent = new Rectangle(textLocation.X, textLocation.Y, int.MaxValue, int.MaxValue);
            User32.Rect extentR = new User32.Rect(extent);
            // DT_NOPREFIX draws an ampersand as itself rather than turning it into an underlined
            // mnemonic.
            User32.DrawText(hdc, s, s.Length, ref extentR, (uint)(User32.DrawTextFlags.DT_TOP | User32.DrawTextFlags.DT_NOPREFIX));

            // Restore DC
            Gdi32.SetBkColor(hdc, oldBack);
            // Colors and font are restored in the reverse order they were set, so the DC is back
            // in its caller's state before it is released.
            Gdi32.SetTextColor(hdc, oldfore);
            Gdi32.SelectObject(hdc, oldFont);
            Gdi32.DeleteObject(hfont);

            g.ReleaseHdc(hdc);
        }
        #endregion
    }
}
