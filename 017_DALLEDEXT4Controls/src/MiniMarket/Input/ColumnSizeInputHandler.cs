/*
 * Resizes the MiniMarket's ColumnWidth by dragging. Each move is measured from the width and
 * pointer X captured when the drag starts, and the handler deregisters itself on mouse up.
 */
using System.Windows.Forms;
using System;

namespace DALLEDEX.T4Controls.MiniMarket.Input
{
    internal class ColumnSizeInputHandler : InputHandler
    {
        private MiniMarket mControl;
        private int mMouseStart;
        int mOrigColWidth;

        public ColumnSizeInputHandler(MiniMarket control,int x,int y)
        {
            mControl = control;
            mMouseStart = x;
            mOrigColWidth = mControl.ColumnWidth;
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.VSplit;
        }

        public void MouseMove(MouseEventArgs e)
        {
            int dx=e.X - mMouseStart;
            // The width is clamped to 10..350; for example, starting at 80 and dragging 100 px
            // left gives -20, which becomes 10. The setter is only called when the value changes.
            int newwidth = Math.Min(350,Math.Max(10,mOrigColWidth + dx));
            if (newwidth != mControl.ColumnWidth)
            {
                mControl.ColumnWidth = newwidth;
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
    }
}
