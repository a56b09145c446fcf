using System.Drawing;
using System.Windows.Forms;

namespace DALLEDEX.T4Chart.Util
{
    internal static class Forms
    {
        /// <summary>
        /// Given a point, relevant to the top-left location of a form (on any screen),
        /// returns a more optimized startup position, for where to next place the form,
        /// preventing it from showing off-screen on the display it's being placed on.
        /// </summary>
        /// <param name="form">The form/window to start.</param>
        /// <param name="loc">The point where the form is calculated to start. If empty, use the form's existing position.</param>
        /// <returns>The optimized start location.</returns>
        public static Point OptimizedStartupPosition(Form form, Point loc)
        {
            Screen s = null;
            // Point (0,0) counts as empty, so it always means the form's current location.
            if (!loc.IsEmpty) {
                s = Screen.FromPoint(loc);
            }
            else {
                s = Screen.FromControl(form);
            }
            Rectangle r = s.WorkingArea;
            Rectangle o = new Rectangle(loc.IsEmpty ? form.Location.X : loc.X, loc.IsEmpty ? form.Location.Y : loc.Y, form.Width, form.Height);
            // First pull the form right and down into the working area, then left and up. The
            // second shift wins, so a form larger than the area ends flush with the right and
            // bottom edges.
            o.Offset(o.X < r.X ? r.X - o.X : 0, o.Top < r.Top ? r.Top - o.Top : 0);
            o.Offset(o.Right > r.Right ? -(o.Right - r.Right) : 0, o.Bottom > r.Bottom ? -(o.Bottom - r.Bottom) : 0);

            // Example: working area (0,0) 1920×1040 with an 800×600 form at (1500,700) returns
            // (1120,440).
            return o.Location;
        }
    }
}
