/*
 * Reorders ladder columns when a column header is dragged sideways. The drag stays inactive until
 * the mouse has moved far enough from where it was pressed. After that, MouseMove and Paint both
 * call UpdateColumnDragMovePosition, which draws a 2-pixel XOR band on the nearest column edge and
 * records its position in mCurrentBandPostion, so the next call knows which band to erase. MouseUp
 * uses the same edge logic to find the drop slot, moves the column in mLadder.Columns, and then
 * clears the ladder's mouse handler to end the drag.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Controls.WinAPI;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Controls.MarketLadder;

internal class ColumnDragMoveMouseHandler : IMouseHandler
{
    /// <summary>
    /// Horizontal travel in pixels that the mouse must exceed from mMouseStart before a press
    /// becomes a drag; a move of exactly 8 pixels does not start one.
    /// </summary>
    private const int DragMoveSensitivity = 8;

    private LadderDisplay mLadder;
    private Column mColumn;
    /// <summary>
    /// Position of mColumn in mLadder.Columns, found by reference in the constructor; it stays 0 if
    /// the column is not in the list.
    /// </summary>
    private int mColumnIndex;
    private int mMouseStart;
    private Range<int> mHoverColumXRange;
    private bool mDragMoveActivated = false;
    /// <summary>
    /// Client x of the band currently on screen, or -1 when none is drawn; the next update erases
    /// the band at this x by drawing it again.
    /// </summary>
    private int mCurrentBandPostion = -1;

    public ColumnDragMoveMouseHandler(LadderDisplay ladder, Column col, Range<int> colxbounds, int mousestart)
    {
        mLadder = ladder;
        mColumn = col;
        mMouseStart = mousestart;
        mHoverColumXRange = colxbounds;
        for (int i = 0; i < mLadder.Columns.Count; i++)
        {
            if (mColumn == mLadder.Columns[i])
            {
                mColumnIndex = i;
                break;
            }
        }
    }

    public bool IsMouseDownOnLadder => false;

    public void MouseMove(MouseEventArgs e)
    {
        if (mDragMoveActivated)
        {
            using Graphics g = mLadder.CreateGraphics();
            UpdateColumnDragMovePosition(g, e.X);
        }
        else if (Math.Abs(mMouseStart - e.X) > DragMoveSensitivity)
        {
            mDragMoveActivated = true;
            using Graphics g = mLadder.CreateGraphics();
            UpdateColumnDragMovePosition(g, e.X);
        }
    }

    public void MouseDown(MouseEventArgs e)
    {
    }

    public void MouseUp(MouseEventArgs e)
    {
        // Find the visible column whose pixel span contains the release x, laying the visible
        // columns end to end from the client's left edge; hidden columns take no space.
        Column hovercol = null;
        Range<int> hovercolrange = Range<int>.Empty;
        int hovercolindex = 0;
        int ml = mLadder.ClientRectangle.Left;
        for (int i = 0; i < mLadder.Columns.Count; i++)
        {
            Column col = mLadder.Columns[i];
            if (!col.Visible) continue;
            hovercolrange = new Range<int>(ml, ml + col.Width);
            if (hovercolrange.Contains(e.X))
            {
                hovercol = col;
                hovercolindex = i;
                break;
            }
            ml += col.Width;
        }
        // The release was outside every visible span: a release left of the client area snaps to
        // the first column, otherwise to the last, whose span ends at ml, the right edge of all
        // visible columns.
        if (hovercol == null)
        {
            if (e.X < mLadder.ClientRectangle.X)
            {
                hovercol = mLadder.Columns[0];
                hovercolrange = new Range<int>(mLadder.ClientRectangle.X, mLadder.ClientRectangle.X + hovercol.Width);
                hovercolindex = 0;
            }
            else
            {
                hovercol = mLadder.Columns[mLadder.Columns.Count - 1];
                hovercolrange = new Range<int>(ml - hovercol.Width, ml);
                hovercolindex = mLadder.Columns.Count - 1;
            }
        }
        int placerel = mLadder.Columns.Count - 1;
        // Dropping onto the dragged column itself leaves the order unchanged.
        if (hovercol != mColumn)
        {
            // The half of the hovered span picks the slot before or after that column; e.g. span
            // 100..160 has midpoint 130, so a release at 125 inserts before it.
            if (e.X < hovercolrange.Start + (hovercolrange.End - hovercolrange.Start) / 2)
            {
                //Insert left of hovercol
                placerel = hovercolindex;
            }
            else
            {
                //Insert right of hovercol
                placerel = hovercolindex + 1;
            }
            // We're effectively going to remove mColumn from mLadder.Columns then insert it at placerel.  Therefore if we're ultimately
            // inserting to the right of where it originally was, which affects the insertion point, we subtract 1 from placerel.
            if (placerel > mColumnIndex)
                placerel--;

            // E.g. with columns A,B,C,D, dropping B (index 1) on the right half of D gives
            // placerel 4, reduced to 3; removing B leaves A,C,D, and inserting at 3 gives A,C,D,B.
            mLadder.Columns.RemoveAt(mColumnIndex);
            mLadder.Columns.Insert(placerel, mColumn);
        }
        // Hands mouse input back to the ladder whether or not the column moved.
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
        // A repaint has already overwritten the XOR band, so the position is cleared first to skip
        // the erase step, and the band is then redrawn from the remembered x.
        int pos = mCurrentBandPostion;
        mCurrentBandPostion = -1;
        UpdateColumnDragMovePosition(g, pos);
    }

    private void UpdateColumnDragMovePosition(Graphics g, int x)
    {
        // Nothing is drawn until the sensitivity threshold has been crossed.
        if (!mDragMoveActivated) return;

        if (mCurrentBandPostion >= 0)
        {
            // Clean up old drawing
            Rectangle rold = new Rectangle(new Point(mCurrentBandPostion, 0), new Size(2, mLadder.ClientRectangle.Height));
            // Drawing the same rectangle again with the XOR pen inverts the pixels back, which
            // erases the old band; the previous raster mode is restored before the device context
            // is released.
            nint hdc = g.GetHdc();
            int oldROP = Gdi32.SetROP2(hdc, (int)Gdi32.ROP2Mode.XOR_PEN);
            Gdi32.Rectangle(hdc, rold.Left, rold.Top, rold.Right, rold.Bottom);
            Gdi32.SetROP2(hdc, oldROP);
            g.ReleaseHdc(hdc);
        }

        // Uses the same column lookup and edge fallback as MouseUp, so the band marks exactly the
        // edge where the column would be inserted.
        Column hovercol = null;
        Range<int> hovercolrange = Range<int>.Empty;
        int ml = mLadder.ClientRectangle.Left;
        for (int i = 0; i < mLadder.Columns.Count; i++)
        {
            Column col = mLadder.Columns[i];
            if (!col.Visible) continue;
            hovercolrange = new Range<int>(ml, ml + col.Width);
            if (hovercolrange.Contains(x))
            {
                hovercol = col;
                break;
            }
            ml += col.Width;
        }
        if (hovercol == null)
        {
            if (x < mLadder.ClientRectangle.X)
            {
                hovercol = mLadder.Columns[0];
                hovercolrange = new Range<int>(mLadder.ClientRectangle.X, mLadder.ClientRectangle.X + hovercol.Width);
            }
            else
            {
                hovercol = mLadder.Columns[mLadder.Columns.Count - 1];
                hovercolrange = new Range<int>(ml - hovercol.Width, ml);
            }
        }
        if (x < hovercolrange.Start + (hovercolrange.End - hovercolrange.Start) / 2)
        {
            //Band to the left of hovercol
            mCurrentBandPostion = hovercolrange.Start;
        }
        else
        {
            //Band to the right of hovercol
            mCurrentBandPostion = hovercolrange.End;
        }
        // A negative x only updates the recorded position and draws nothing.
        if (x >= 0)
        {
            // Draw new band
            Rectangle rnew = new Rectangle(new Point(mCurrentBandPostion, 0), new Size(2, mLadder.ClientRectangle.Height));
            nint hdc = g.GetHdc();
            int oldROP = Gdi32.SetROP2(hdc, (int)Gdi32.ROP2Mode.XOR_PEN);
            Gdi32.Rectangle(hdc, rnew.Left, rnew.Top, rnew.Right, rnew.Bottom);
            Gdi32.SetROP2(hdc, oldROP);
            g.ReleaseHdc(hdc);
        }
    }
}
