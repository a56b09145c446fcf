/*
 * Paints flat button visuals directly onto a caller's Graphics, using colours from
 * EditorThemeStyles. PaintFlatButton chooses border, background and text colours from the
 * ButtonMode, fills and outlines the rectangle, then centres the text. PaintCloseSymbol draws a
 * small two-pixel-wide X centred in the same rectangle. FlatButton.OnPaint calls PaintFlatButton
 * with empty text and then PaintCloseSymbol when it wants the X, so the glyph lands on a finished
 * face. Neither method keeps state between calls.
 */
using static DALLEDEX.T4Grid.T4Grid;
using System;
using System.Drawing;

namespace DALLEDEX.T4Grid.Controls
{
	/// <summary>
	/// Common drawing routines. Use to eliminate the need to create and maintain a bitmap
	/// for standard operations.
	/// </summary>
	
	public class Drawing
	{ 		
		//----------------------
		// PaintFlatButton
		//----------------------
		public static void PaintFlatButton(Graphics g, Rectangle rect, Font font, string buttontext, ButtonMode buttonmode)
		{
			Color bordercolor = EditorThemeStyles.ButtonBorderColor;
			Color backcolor = EditorThemeStyles.ButtonBackColor;
			Color forecolor = EditorThemeStyles.ButtonTextColor;
			// ButtonMode.None and any mode not listed keep the theme defaults set above. Disabled
			// only dims the text, while highlight and pressed share the active border and differ
			// only in background.
			switch (buttonmode)
			{
				case ButtonMode.Disabled:
					forecolor = EditorThemeStyles.ButtonTextShadowColor;
					break;
				case ButtonMode.ButtonHighlight:
					bordercolor = EditorThemeStyles.ButtonBorderColorActive;
					backcolor = EditorThemeStyles.ButtonBackColorOver;
					break;
				case ButtonMode.ButtonDown:
					bordercolor = EditorThemeStyles.ButtonBorderColorActive;
					backcolor = EditorThemeStyles.ButtonBackColorDown;
					break;
			}

			// Each pen, brush and format below is added to dc, which the using block disposes on
			// exit, even if a draw call throws.
			using (DisposableCollection dc = new DisposableCollection())
			{
				Pen borderpen = new Pen(bordercolor);
				dc.Add(borderpen);
				Brush backgrndbrush = new SolidBrush(backcolor);
				dc.Add(backgrndbrush);
				Brush textbrush = new SolidBrush(forecolor);
				dc.Add(textbrush);
				g.FillRectangle(backgrndbrush, rect);
				// GDI+ outlines one pixel beyond the given width and height, so subtracting 1
				// keeps the border inside rect.
				g.DrawRectangle(borderpen, rect.X, rect.Y, rect.Width-1, rect.Height-1);

				StringFormat stringformat = new StringFormat(StringFormat.GenericDefault);
				stringformat.Alignment = StringAlignment.Center;	//Horizontal
				stringformat.LineAlignment = StringAlignment.Center;	//Vertical
				stringformat.Trimming = StringTrimming.None;
				stringformat.FormatFlags |= StringFormatFlags.NoWrap; 
				dc.Add(stringformat);
				g.DrawString(buttontext, font, textbrush, rect, stringformat); 
			}
		}

		//---------------------------
		// PaintCloseSymbol
		//---------------------------
		public static void PaintCloseSymbol(Graphics g, Rectangle rect, Font font, ButtonMode buttonmode)
		{
			using (DisposableCollection dc = new DisposableCollection())
			{
				Pen xpen = new Pen(EditorThemeStyles.ButtonTextColor);
				dc.Add(xpen);
				
				int innerwidth = 7;     //If this is odd, then the cross will be symmetric

				// This centres the 7-pixel box: for a 16-wide rect, (16 - 7) / 2 = 4.5 truncates
				// to 4, so the X starts 4 pixels in.
				int innerheightwidth = Convert.ToInt32(Math.Truncate((rect.Width - innerwidth) / 2d));
				int innerheightheight = Convert.ToInt32(Math.Truncate((rect.Height - innerwidth) / 2d));

				Rectangle startrect = new Rectangle(rect.X + innerheightwidth, rect.Y + innerheightheight, innerwidth, innerwidth);

				//This paints a thick X
				g.DrawLine(xpen, startrect.X, startrect.Y, startrect.Right, startrect.Bottom);
				g.DrawLine(xpen, startrect.X, startrect.Bottom, startrect.Right, startrect.Y);
				// Redrawing both diagonals one pixel to the left thickens each stroke to two
				// pixels.
				startrect.Offset(-1, 0);
				g.DrawLine(xpen, startrect.X, startrect.Y, startrect.Right, startrect.Bottom);
				g.DrawLine(xpen, startrect.X, startrect.Bottom, startrect.Right, startrect.Y);
			}
		}
	}
}
