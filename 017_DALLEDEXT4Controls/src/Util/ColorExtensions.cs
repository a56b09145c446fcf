using System.Drawing;

namespace DALLEDEX.T4Controls.Util
{
    /// <summary>
    /// Colour helpers the front-end's controls call on a colour (ImageLabel2): the contrast work is 012's Draw.
    /// </summary>
    public static class ColorExtensions
    {
        /// <summary>The fore colour, pushed away from the back colour when the two are too close to read.</summary>
        public static Color GetContrastForeColor(this Color forecolor, Color backcolor, bool enabled)
        {
            return DALLEDEX.APIPlus.Draw.GetContrastForeColor(forecolor, backcolor, enabled);
        }
    }
}
