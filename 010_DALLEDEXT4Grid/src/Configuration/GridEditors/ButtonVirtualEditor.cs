/*
 * Draws a flat button inside a grid cell and runs a supplied action when a press and release land
 * on the same cell. SetMouseDown records the row and column under the press. SetMouseUp invokes
 * the action only when the release matches that record. Both paths, and ClearMouseState, then
 * clear the record, so each press fires at most once. Paint chooses the drawn state on every
 * repaint from the enabled flag, the mouse position and the buttons, whether or not a press is
 * recorded.
 */
using System;
using System.ComponentModel.Design;
using System.Drawing;
using System.Drawing.Design;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.Configuration.GridEditors
{
    /// <summary>
    /// Not a Control, so all mouse input and painting reach it through calls from the owning grid.
    /// </summary>
    internal class ButtonVirtualEditor
    {
        private System.Action mAction;
        private string mButtonText;
        private int mColLeft;
        private int mColWidth;
        /// <summary>
        /// The row and column captured at mouse down; both are null when no press is pending, which
        /// is what HasMouse reports.
        /// </summary>
        private GridRow mMouseDownGridRow;
        private GridColumn mMouseDownGridColumn;

        public ButtonVirtualEditor(string buttontext, System.Action action)
        {
            mButtonText = buttontext;
            mAction = action;
        }

        public void SetMouseDown(GridRow row, GridColumn col, Point mousepos)
        {
            // A press outside any cell clears a stale record, so a later release cannot match it.
            if (row != null && col != null)
            {
                mMouseDownGridRow = row;
                mMouseDownGridColumn = col;
            }
            else
            {
                mMouseDownGridRow = null;
                mMouseDownGridColumn = null;
            }
        }

        public void SetMouseUp(GridRow row, GridColumn col, Point mousepos)
        {
            if (row != null && col != null)
            {
                // Rows compare with Equals but columns by reference, so the column must be the
                // same instance that was recorded at mouse down.
                if (row.Equals(mMouseDownGridRow) && (object)col == (object)mMouseDownGridColumn)
                {
                    // Exceptions from the action are traced and swallowed, so a failing action
                    // still lets the mouse state reset below.
                    try
                    {
                        if (mAction != null)
                        {
                            mAction();
                        }
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("ButtonsVirtualEditor.SetMouseUp(), Delegate threw exception: {0}", ex);
                    }
                }
            }
            // The reset runs whether or not the action fired, so a second release without a new
            // press does nothing.
            mMouseDownGridRow = null;
            mMouseDownGridColumn = null;
        }

        public void ClearMouseState()
        {
            mMouseDownGridRow = null;
            mMouseDownGridColumn = null;
        }

        /// <summary>
        /// True from a press recorded on a cell until the next release or ClearMouseState.
        /// </summary>
        public bool HasMouse
        {
            get
            {
                return (mMouseDownGridRow != null && mMouseDownGridColumn != null);
            }
        }

        /// <summary>
        /// mousept is tested directly against cellrect, so it must be in the same coordinates as
        /// the cell rectangle.
        /// </summary>
        public void Paint(Graphics g, GraphicsCache gc, Rectangle cellrect, Style style, Font basefont, Point mousept, MouseButtons buttons, bool enabled)
        {
            mColLeft = cellrect.Left;
            mColWidth = cellrect.Width;
            Rectangle r = cellrect;

            DALLEDEX.T4Grid.Controls.ButtonMode lmode = DALLEDEX.T4Grid.Controls.ButtonMode.None;

            // Disabled wins over hover. With the pointer inside the cell, a held left button gives
            // the pressed look and anything else gives the highlight; outside the cell the mode
            // stays None.
            if (enabled == false)
            {
                lmode = DALLEDEX.T4Grid.Controls.ButtonMode.Disabled;
            }
            else if (r.Contains(mousept))
            {
                if (buttons == MouseButtons.Left)
                {
                    lmode = DALLEDEX.T4Grid.Controls.ButtonMode.ButtonDown;
                }
                else
                {
                    lmode = DALLEDEX.T4Grid.Controls.ButtonMode.ButtonHighlight;
                }
            }

            // The font comes from the shared graphics cache, resolved from the cell style and the
            // base font.
            Font f = gc.GetFont(style, basefont);

            DALLEDEX.T4Grid.Controls.Drawing.PaintFlatButton(g, r, f, mButtonText, lmode);
        }

 
    }
}
