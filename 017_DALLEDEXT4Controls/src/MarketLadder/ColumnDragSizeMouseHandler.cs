/*
 * Resizes a ladder column by dragging the right edge of its header. A 2-pixel XOR bar follows the
 * mouse from construction onward. UpdateColumnDragSizePosition erases the bar at mMouseCurrent and
 * draws a new one, and the constructor, MouseMove, MouseUp and Paint all go through it. On
 * release, the new width is the distance from the column's left edge to the last drawn bar, and
 * the ladder's handler is then cleared.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Controls.WinAPI;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Controls.MarketLadder;

internal class ColumnDragSizeMouseHandler : IMouseHandler
{
    private LadderDisplay mLadder;
    private Column mColumn;
    private Range<int> mColumnXBounds;
    private int mMouseStart;
    /// <summary>
    /// x of the bar now on screen, or -1 when none is drawn; MouseUp takes the width from this
    /// value, so the width is already clamped.
    /// </summary>
    private int mMouseCurrent = -1;

    public ColumnDragSizeMouseHandler(LadderDisplay ladder, Column col, Range<int> colxbounds, int mousestart)
    {
        mLadder = ladder;
        mColumn = col;
        mColumnXBounds = colxbounds;
        mMouseStart = mousestart;
        using Graphics g = mLadder.CreateGraphics();
        UpdateColumnDragSizePosition(g, mMouseStart); //Setup initial vertical bar
    }

    public bool IsMouseDownOnLadder => false;

    public void MouseMove(MouseEventArgs e)
    {
        using Graphics g = mLadder.CreateGraphics();
        UpdateColumnDragSizePosition(g, e.X);
    }

    public void MouseDown(MouseEventArgs e)
    {
    }

    public void MouseUp(MouseEventArgs e)
    {
        // Releasing at the press x leaves the width untouched.
        if (e.X != mMouseStart)
        {
            // E.g. a column starting at 100 with the bar last at 160 gets width 60; the bar is
            // never left of Start + 1, so the result is at least 1.
            int newsize = Math.Max(1, mMouseCurrent - mColumnXBounds.Start);

            using Graphics g = mLadder.CreateGraphics();
            UpdateColumnDragSizePosition(g, -1); //Erase the last drag vbar
            
            mColumn.Width = newsize;
        }
        mLadder.SetMouseHandler(null);
    }

    public void MouseLeave(EventArgs e)
    {
    }

    public void Abort()
    {
    }

    public void Paint(Graphics g)
    {
        // The repaint has wiped the XOR bar, so mMouseCurrent is reset to skip the erase and the
        // bar is redrawn at the same x; a value of -1 draws nothing.
        int pos = mMouseCurrent;
        mMouseCurrent = -1;
        UpdateColumnDragSizePosition(g, pos);
    }

    private void UpdateColumnDragSizePosition(Graphics g, int x)
    {
        Point dragPos = new Point(mMouseCurrent, mLadder.ClientRectangle.Top);
        // Redrawing the old bar in XOR mode restores the pixels beneath it.
        if (mMouseCurrent >= 0)
        {
            // Clean up old drawing
            dragPos.Offset(-1, 0); //Center the line under the mouse...
            Rectangle rold = new Rectangle(dragPos, new Size(2, mLadder.ClientRectangle.Height));
            nint hdc = g.GetHdc();
            int oldROP = Gdi32.SetROP2(hdc, (int)Gdi32.ROP2Mode.XOR_PEN);
            Gdi32.Rectangle(hdc, rold.Left, rold.Top, rold.Right, rold.Bottom);
            Gdi32.SetROP2(hdc, oldROP);
            g.ReleaseHdc(hdc);
        }
        // A negative x only erases and leaves mMouseCurrent at its old value.
        if (x >= 0)
        {
            // Draw new line
            if (x < mColumnXBounds.Start + 1)
                x = mColumnXBounds.Start + 1; //Minimum of 1 pixel width...
            mMouseCurrent = x;
            dragPos = new Point(mMouseCurrent, mLadder.ClientRectangle.Top);
            dragPos.Offset(-1, 0); //Center the line under the mouse...
            Rectangle rnew = new Rectangle(dragPos, new Size(2, mLadder.ClientRectangle.Height));
            nint hdc = g.GetHdc();
            int oldROP = Gdi32.SetROP2(hdc, (int)Gdi32.ROP2Mode.XOR_PEN);
            Gdi32.Rectangle(hdc, rnew.Left, rnew.Top, rnew.Right, rnew.Bottom);
            Gdi32.SetROP2(hdc, oldROP);
            g.ReleaseHdc(hdc);
            g.Flush();
        }
    }

}
