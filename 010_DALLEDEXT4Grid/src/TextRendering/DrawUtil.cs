/*
 * Measures words for the HTML renderer and draws simple lines and rectangles through native GDI
 * handles. Measuring caches its result on the word, sends non-Windows hosts to a managed path, and
 * splits pre-formatted words from ordinary ones. Each native step follows one pattern: make an
 * HFONT or HPEN from the managed object, select it into the device context, call the GDI function,
 * then select the previous object back and delete the handle. The two font-metric helpers return a
 * zeroed struct instead of throwing when GDI gives no data.
 */
using System;
using System.Drawing;
using System.Drawing.Text;
using System.Runtime.InteropServices;
using DALLEDEX.T4Grid.WinAPI;
using DALLEDEX.T4Grid.Drawing;

namespace DALLEDEX.T4Grid.TextRendering
{
	/// <summary>
	/// Utility class for the HtmlRenderer.
	/// </summary>
	internal static class DrawUtil
	{

		/// <summary>
		/// Measures the size of a word in the current font, setting the Width,
		/// Height and Baseline values.
		/// </summary>
		/// <param name="p"></param>
		/// <param name="word"></param>
		public static void MeasureWord(PaintArgs p, Word word)
		{
			// A word is measured once; later calls reuse its stored metrics.
			if(word.Measured)
				return;

			// Off Windows there is no HDC to measure with, so the managed text path does the work.
			if(!User32.IsWindows)
			{
				ManagedText.MeasureWord(p, word);
				return;
			}

			// Pre-formatted text is measured with DrawText so its line breaks give a multi-line
			// rectangle.
			if(word.IsPre)
			{
				MeasurePreWord(p, word);
				return;
			}

			var font = word.Style.GetFont(p.BaseFont);
			// The HFONT is a native copy of the font; it is selected into the DC for measuring and
			// released at the end.
			var hFont = font.ToHfont();
			var oldFont = Gdi32.SelectObject(p.Hdc, hFont);
			// Measures the full text, including any trailing whitespace.
			Gdi32.GetTextExtentPoint32A(p.Hdc, word.Text, word.Text.Length, out var size);
			var sz = new Size(size.cx, size.cy);

			var height = sz.Height;
			var width = sz.Width;
			int spaceWidth;
			// With a trailing space, spaceWidth is the width of the text with trailing whitespace
			// trimmed; otherwise it equals the full width.
			if(word.SpaceAfter)
			{
				var t = word.Text.TrimEnd();
				Gdi32.GetTextExtentPoint32A(p.Hdc, t, t.Length, out size);
				sz = new Size(size.cx, size.cy);
				spaceWidth = sz.Width;
			}
			else
				spaceWidth = width;

			// The baseline is the font's ascent, the distance from the top of the cell to the
			// baseline.
			var otm = p.GetFontMetrics(font);
			var baseline = otm.otmTextMetrics.tmAscent;

			word.Metrics = new WordMetrics(height, width, spaceWidth, baseline);

			// Restoring the old font before deleting the HFONT keeps a handle that is still
			// selected in the DC from being deleted.
			Gdi32.SelectObject(p.Hdc, oldFont);
			Gdi32.DeleteObject(hFont);
			font.Dispose();
		}

		/// <summary>
		/// Calculates the word measurements for a 'pre-formatted' HTML word. 
		/// The <see cref="Word"/> passed in is assumed to be a pre-formatted word.
		/// </summary>
		/// <param name="p">A <see cref="PaintArgs"/> defining the drawing context.</param>
		/// <param name="word">The pre-formatted <see cref="Word"/> whose dimensions need to be calculated.</param>
		private static void MeasurePreWord(PaintArgs p, Word word)
		{
			var font = word.Style.GetFont(p.BaseFont);
			var hFont = font.ToHfont();
			var oldFont = Gdi32.SelectObject(p.Hdc, hFont);

			// DT_CALCRECT makes DrawText write the needed size into rc without drawing, and
			// DT_NOPREFIX keeps '&' as literal text.
			var rc = new User32.Rect(Rectangle.Empty);
			User32.DrawText(p.Hdc, word.Text, word.Text.Length, ref rc, User32.DT_CALCRECT | User32.DT_NOPREFIX);
			var sz = new Size(rc.Right - rc.Left, rc.Bottom - rc.Top);

			var height = sz.Height;
			var width = sz.Width;
			// Pre words use the whole width as spaceWidth.
			var spaceWidth = sz.Width;

			// Outline metrics exist only for outline fonts; for others the zeroed struct gives a
			// baseline of 0.
			var otm = GetOutlineMetrics(p.Hdc, font);
			var baseline = otm.otmTextMetrics.tmAscent;

			word.Metrics = new WordMetrics(height, width, spaceWidth, baseline);

			Gdi32.SelectObject(p.Hdc, oldFont);
			Gdi32.DeleteObject(hFont);
			font.Dispose();
		}

		/// <summary>
		/// Returns basic text metrics for the font, or a zeroed struct after tracing the error if
		/// the GDI calls throw.
		/// </summary>
		public static Gdi32.TEXTMETRIC GetFontMetrics(IntPtr hdc, Font font)
		{
			Gdi32.TEXTMETRIC ret;

			var hFont = font.ToHfont();
			try
			{
				var oldFont = Gdi32.SelectObject(hdc, hFont);

				Gdi32.GetTextMetrics(hdc, out ret);

				Gdi32.SelectObject(hdc, oldFont);
				return ret;
			}
			catch(Exception e)
			{
				Tracing.ErrorTrace("DrawUtil.GetFontMetrics(), Error: {0}", e);
			}
			finally
			{
				// The HFONT is deleted on both the success and failure paths.
				Gdi32.DeleteObject(hFont);
			}

			return new Gdi32.TEXTMETRIC();
		}

		/// <summary>
		/// Obtains the full output metrics for a font.
		/// </summary>
		/// <param name="hdc"></param>
		/// <param name="font"></param>
		/// <returns></returns>
		public static Gdi32.OUTLINETEXTMETRIC GetOutlineMetrics(IntPtr hdc, Font font)
		{
			var hFont= font.ToHfont();
			var oldFont = Gdi32.SelectObject(hdc, hFont);
			// A call with size 0 and a null buffer asks GDI for the byte count the metrics need; 0
			// means the font has no outline metrics.
			var sz = Gdi32.GetOutlineTextMetrics(hdc, 0, IntPtr.Zero);
			if(sz == 0)
			{
				Gdi32.SelectObject(hdc, oldFont);
				Gdi32.DeleteObject(hFont);
				return new Gdi32.OUTLINETEXTMETRIC();
			}

			// The buffer is unmanaged because GDI fills it directly; the finally block frees it
			// whether or not the copy succeeds.
			var buffer = Marshal.AllocHGlobal((int)sz);
			try
			{
				// Only a nonzero result means GDI filled the buffer, so only then is it copied
				// into the managed struct.
				if(Gdi32.GetOutlineTextMetrics(hdc, sz, buffer) != 0)
					return (Gdi32.OUTLINETEXTMETRIC)Marshal.PtrToStructure(buffer, typeof(Gdi32.OUTLINETEXTMETRIC));
			}
			catch(Exception e)
			{
				Tracing.ErrorTrace("DrawUtil.GetOutlineMetrics(), Error: {0}", e);
			}
			finally
			{
				// Frees the buffer and restores the DC's font on every path, including the early
				// return inside the try.
				Marshal.FreeHGlobal(buffer);

				Gdi32.SelectObject(hdc, oldFont);
				Gdi32.DeleteObject(hFont);
			}
			return new Gdi32.OUTLINETEXTMETRIC();
		}

		public static void DrawRect(IntPtr hdc, Rectangle rect, Pen pen)
		{
			// Pen width is truncated to whole pixels and the color turned into a Win32 COLORREF
			// for the native pen.
			var hPen = Gdi32.CreatePen(Gdi32.PenStyle.PS_GEOMETRIC, (int)pen.Width, (uint)ColorTranslator.ToWin32(pen.Color));
			var oldPen = Gdi32.SelectObject(hdc, hPen);
			// GDI Rectangle outlines with the selected pen and fills the interior with the DC's
			// current brush.
			Gdi32.Rectangle(hdc, rect.Left, rect.Top, rect.Right, rect.Bottom);
			Gdi32.SelectObject(hdc, oldPen);
			Gdi32.DeleteObject(hPen);
		}

		public static void DrawLine(IntPtr hdc, int x1, int y1, int x2, int y2, Pen pen)
		{
			var hPen = Gdi32.CreatePen(Gdi32.PenStyle.PS_GEOMETRIC, (int)pen.Width, (uint)ColorTranslator.ToWin32(pen.Color));
			var oldPen = Gdi32.SelectObject(hdc, hPen);
			// MoveToEx sets the start point without drawing; LineTo then draws to the end point,
			// leaving that last pixel out.
			Gdi32.MoveToEx(hdc, x1, y1, IntPtr.Zero);
			Gdi32.LineTo(hdc, x2, y2);
			Gdi32.SelectObject(hdc, oldPen);
			Gdi32.DeleteObject(hPen);
		}
	}
}
