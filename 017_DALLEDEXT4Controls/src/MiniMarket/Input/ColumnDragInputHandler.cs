/*
 * Reorders a MiniMarket column while the mouse drags it. Each time the pointer moves more than
 * half a column width from its anchor, the column shifts one slot, the anchor shifts by one column
 * width, and the pointer is moved onto the new anchor. MouseUp ends the drag by deregistering the
 * handler from the control.
 */
using System.Windows.Forms;
using System;
using DALLEDEX.T4Controls.WinAPI;

namespace DALLEDEX.T4Controls.MiniMarket.Input
{
    internal class ColumnDragInputHandler : InputHandler
    {
        private MiniMarket mControl;
        private int mMouseStart;
        ColumnDef mColumn;

        public ColumnDragInputHandler(MiniMarket control, ColumnDef col, int x, int y)
        {
            mControl = control;
            mMouseStart = x;
            mColumn = col;
        }

        public void MouseMove(MouseEventArgs e)
        {
            // Example: ColumnWidth 80, anchor 200 and pointer at 241 give dx 41, which is over 40,
            // so the column moves right, the anchor becomes 280 and the pointer jumps to 280. At
            // the first or last slot nothing moves and the anchor stays where it is.
            int dxMouse = e.X - mMouseStart;
            if (Math.Abs(dxMouse) > mControl.ColumnWidth / 2)
            {
                if (dxMouse < 0)
                {
                    if (mControl.ColumnIndex(mColumn) > 0)
                    {
                        mControl.MoveColumn(mColumn, mControl.ColumnIndex(mColumn) - 1);

                        mMouseStart -= mControl.ColumnWidth;
                        MoveMousePointer(mMouseStart, e.Y);

                    }
                }
                else
                {
                    if (mControl.ColumnIndex(mColumn) < mControl.ColumnCount - 1)
                    {
                        mControl.MoveColumn(mColumn, mControl.ColumnIndex(mColumn) + 1);
                        mMouseStart += mControl.ColumnWidth;
                        MoveMousePointer(mMouseStart, e.Y);
                    }
                }
            }
        }
        public void MouseDown(MouseEventArgs e)
        {
        }
        public void MouseUp(MouseEventArgs e)
        {
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
            mControl.DeregisterInputHandler(this);
        }
        public void MouseLeave(EventArgs e)
        {
        }

        /// <summary>
        /// SetCursorPos takes screen coordinates, so the client-relative point is first converted
        /// with ClientToScreen against the control's window handle.
        /// </summary>
        private void MoveMousePointer(int x, int y)
        {
            User32.POINT pt = new User32.POINT();
            pt.x = x;
            pt.y = y;
            User32.ClientToScreen(this.mControl.Handle, ref pt);
            User32.SetCursorPos(pt.x,pt.y);
        }
    }
}
