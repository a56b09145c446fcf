/*
 * Measures and draws text through plain GDI+ Graphics calls, with no native text API, and reports
 * itself as the basic render mode.
 */
using System.Drawing;

namespace DALLEDEX.T4Grid.TextRendering
{
	internal class BasicTextRenderer : ITextRenderer
	{
		public TextRenderMode TextRenderMode => TextRenderMode.Basic;

		public SizeF MeasureString(Graphics g, string s, Font font, StringFormat format)
		{
			// A width of int.MaxValue leaves the text room to lay out unwrapped, so the size
			// reflects its natural extent.
			return g.MeasureString(s, font, int.MaxValue, format);
		}

		public SizeF MeasureString(Graphics g, string s, Font font, int width, StringFormat format)
		{
			return g.MeasureString(s, font, width, format);
		}

		public void DrawString(Graphics g, string s, Font font, Color foreColor, Color backColor, Rectangle layoutRectangle, StringFormat format)
		{
			// The brush is created per call and disposed once the string is drawn; backColor is
			// not used here.
			using(Brush b = new SolidBrush(foreColor))
				g.DrawString(s, font, b, layoutRectangle, format);
		}
	}
}
