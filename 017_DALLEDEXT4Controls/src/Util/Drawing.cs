using System.Drawing;

namespace DALLEDEX.T4Controls.Util
{
    /// <summary>
    /// Drawing helpers the front-end reaches under this name; the colour work is 012's Draw.
    /// </summary>
    public static class Drawing
    {
        public static Color GetHighlightBackColor(Color backcolor, int amt)
        {
            return DALLEDEX.APIPlus.Draw.GetHighlightBackColor(backcolor, amt);
        }
    }
}
