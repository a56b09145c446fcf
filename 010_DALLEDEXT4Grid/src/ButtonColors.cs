/*
 * Holds one shared, mutable set of button colors. The private constructor means the class alone
 * creates instances, and Properties always returns the single static one, so changing a field
 * changes it for every reader.
 */
using System.Drawing;

namespace DALLEDEX.T4Grid
{
    public class ButtonColors
    {
        static ButtonColors mInstance = new ButtonColors();

        public Color BackColor = SystemColors.ControlLight;
        public Color BackColorDown = Color.FromArgb(133, 146, 181);
        public Color BackColorOver = Color.FromArgb(182, 189, 210);
        public Color BorderColorActive = Color.DarkBlue;
        public Color BorderColor = Color.FromArgb(128, 128, 128);
        public Color TextColor = Color.Black;
        public Color TextShadowColor = Color.FromArgb(133, 146, 181);

        private ButtonColors()
        {
        }

        public static ButtonColors Properties
        {
            get
            {
                return mInstance;
            }
        }
    }



}
