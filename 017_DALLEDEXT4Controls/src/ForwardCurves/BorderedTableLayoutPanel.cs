/*
 * Draws a one-pixel outline around every cell of a table layout, using the theme's form-display
 * border colour, after the base cell painting has run.
 */
using System.Drawing;
using System.Windows.Forms;

using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.ForwardCurves {
    public class BorderedTableLayoutPanel : TableLayoutPanel {

        protected override void OnCellPaint(TableLayoutCellPaintEventArgs e) {
            // The base paint runs first, so the border is drawn over whatever it renders.
            base.OnCellPaint(e);

            Rectangle bounds = new Rectangle {
                X = e.CellBounds.X,
                Y = e.CellBounds.Y,
                Width = e.CellBounds.Width,
                Height = e.CellBounds.Height,
            };

            // A pen is created and disposed for each cell painted.
            using(var pn = new Pen(Theme.Instance.Styles.FormDisplay.BorderColor))
                e.Graphics.DrawRectangle(pn, e.CellBounds);
        }
    }
}
