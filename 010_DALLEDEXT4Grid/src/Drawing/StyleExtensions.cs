/*
 * Builds a new Font from a base font, replacing its family, size or style with the IStyle's values
 * only where the style's flags mark them set and the value can be used.
 */
using System.Drawing;

namespace DALLEDEX.T4Grid.Drawing
{
	/// <summary>
	/// Extension class for IStyle.
	/// </summary>
	
	public static class StyleExtensions
	{
		//--------------------
		// GetFont
		//--------------------
		public static Font GetFont(this IStyle style, Font baseFont)
		{
			
			string family = baseFont.FontFamily.Name;
			float size =  baseFont.Size;
			FontStyle fontstyle =  baseFont.Style;
			
			if ((style.Flags & StyleFlags.FontFamily) != 0)
			{
				if (style.FontFamily != string.Empty)
					family = style.FontFamily;
			}
			if ((style.Flags & StyleFlags.FontSize) != 0)
			{
				// A flagged size of 0 or less is ignored.
				if (style.FontSize > 0)
					size = style.FontSize;
			}
			if ((style.Flags & StyleFlags.FontStyle) != 0)
			{
				fontstyle = style.FontStyle;
			}
			
			
			// A new Font is created on every call, and the caller owns it and must dispose it.
			return new Font(family, size, fontstyle);
		}
	}
}
