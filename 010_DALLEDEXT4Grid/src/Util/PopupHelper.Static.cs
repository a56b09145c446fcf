using System.Drawing;
using System.Windows.Forms;

namespace DALLEDEX.T4Grid.Util
{
    public partial class PopupHelper
    {
        /// <summary>
        /// The form of the topmost open popup, or null when none is open.
        /// </summary>
        public static Form TopForm
        {
            get
            {
                if (PopupStack.Count == 0) return null;
                return (PopupStack.Peek() as PopupHelper)?.popup;
            }
        }

        /// <summary>
        /// Shows popupform as a popup of owner; owned popups are disposed when they close.
        /// </summary>
        public static void ShowPopup(Form owner, Form popupform, Point location, bool owned)
        {
            PopupHelper h = new PopupHelper(owner);
            h.ShowPopup(popupform, location, owned);
        }

        /// <summary>
        /// Closes the open popup showing popupform, with any popups opened above it.
        /// </summary>
        public static void ClosePopup(Form popupform)
        {
            if (popupform == null) return;
            foreach (PopupHelper ph in PopupStack)
            {
                if (ph.popup == popupform)
                {
                    ClosePopups(ph);
                    return;
                }
            }
        }
    }
}
