using System.Drawing;

namespace DALLEDEX.T4Spreader.Properties
{
    /// <summary>
    /// The project's resources: CheckedMenu is a blank 16x16 image.
    /// </summary>
    internal static class Resources
    {
        private static Image moCheckedMenu;

        internal static Image CheckedMenu
        {
            get
            {
                if (moCheckedMenu == null)
                    moCheckedMenu = new Bitmap(16, 16);
                return moCheckedMenu;
            }
        }
    }
}
