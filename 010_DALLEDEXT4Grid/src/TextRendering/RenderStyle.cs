using System;
using System.Drawing;

using WF = System.Windows.Forms;
using DALLEDEX.T4Grid.Drawing;
using DALLEDEX.T4Grid.WinAPI;

namespace DALLEDEX.T4Grid.TextRendering
{
    /// <summary>
    /// Extension of Style to include a default Font in the TextRenderer.
    /// </summary>
    public sealed class RenderStyle : DALLEDEX.T4Grid.Drawing.Style
    {

        Font mBaseFont;
        
        /// <summary>
        /// The base font supplies the family, size and style for any font part this style leaves
        /// unset.
        /// </summary>
        internal RenderStyle(string name, Font basefont)
            : base(name)
        {
            mBaseFont = basefont;
        }



        /// <summary>
        /// Get the background brush defined by this style.
        /// </summary>
        /// <returns></returns>
        public Brush GetBackgroundBrush()
        {
            // A new brush is returned on each call; the caller owns it and must dispose it.
            return new SolidBrush(BackColor);
        }


        /// <summary>
        /// Get the font brush defined by this style.
        /// </summary>
        /// <returns></returns>
        public Brush GetFontBrush()
        {
            return new SolidBrush(ForeColor);
        }


        /// <summary>
        /// Get the font color to use, if ForeColor is not set return defaultForeColor.
        /// </summary>
        /// <param name="defaultForeColor"></param>
        /// <returns></returns>
        public Color GetForeColor(Color defaultForeColor)
        {
            // The flag, not the color value, decides whether this style overrides the default.
            if (Flags.HasFlag(StyleFlags.ForeColor))
            {
                return ForeColor;
            }
            return defaultForeColor;
        }


        /// <summary>
        /// Get the background color to use, if BackColor is not set return defaultBackColor.
        /// </summary>
        /// <param name="defaultBackColor"></param>
        /// <returns></returns>
        public Color GetBackColor(Color defaultBackColor)
        {
            if (Flags.HasFlag(StyleFlags.BackColor))
            {
                return BackColor;
            }
            return defaultBackColor;
        }
    }
}
