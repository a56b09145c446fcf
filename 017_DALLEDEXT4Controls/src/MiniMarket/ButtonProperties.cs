/*
 * Holds the five button-state colors (pressed fill, hover fill, active border, border and shadow)
 * as public mutable fields, shared through DisplayProperties.ButtonColors.
 */
using System.Drawing;

namespace DALLEDEX.T4Controls.MiniMarket
{
	public class ButtonProperties
	{
        public Color BackColorDown = Color.FromArgb(133, 146, 181);
        public Color BackColorOver = Color.FromArgb(182, 189, 210);
        public Color BorderColorActive = Color.DarkBlue;
        public Color BorderColor = Color.FromArgb(128, 128, 128);
        public Color ShadowColor = Color.FromArgb(133, 146, 181);
	}

}
