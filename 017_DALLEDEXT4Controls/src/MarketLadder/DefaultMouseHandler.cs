/*
 * Handles mouse input for the ladder when no drag is in progress. Near the right edge of a column
 * header it shows a split cursor. A left press on a header installs ColumnDragSizeMouseHandler or
 * ColumnDragMoveMouseHandler through SetMouseHandler to take over the drag. A press on a priced
 * ladder cell sets mMouseDownOnLadder. When MouseDownTrading is off and auto-tracking is Centered,
 * ladder updates are suspended on that press and resumed by MouseUp.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DALLEDEX.T4Controls.MarketLadder;

internal class DefaultMouseHandler : IMouseHandler
{
    private LadderDisplay mLadder;
    /// <summary>
    /// True between a press on a ladder price cell and the next MouseUp, so ResumeUpdates runs only
    /// after a matching press.
    /// </summary>
    private bool mMouseDownOnLadder = false;

    public DefaultMouseHandler(LadderDisplay ladder)
    {
        mLadder = ladder;
        mLadder.Cursor = Cursors.Default;
    }

    public bool IsMouseDownOnLadder => false;

    public void MouseMove(MouseEventArgs e)
    {
        HitInfo hitinfo = mLadder.ComputeHitInfo(e.X, e.Y);
        Cursor newcursor = Cursors.Default;
        if ((hitinfo.InColumnHeader) && (hitinfo.Column != null) && (!hitinfo.ColumnXRange.IsEmpty))
        {
            // The cursor changes within 3 pixels of the header's right edge, while MouseDown
            // accepts up to 5, so a press just outside the split-cursor zone still starts a
            // resize.
            if (Math.Abs(e.X - hitinfo.ColumnXRange.End) < 4)
            {
                newcursor = Cursors.VSplit;
            }
        }
        if (mLadder.Cursor != newcursor)
            mLadder.Cursor = newcursor;
    }

    public void MouseDown(MouseEventArgs e)
    {
        if (e.Button == MouseButtons.Left)
        {
            HitInfo hitinfo = mLadder.ComputeHitInfo(e.X, e.Y);
            if ((hitinfo.InColumnHeader) && (hitinfo.Column != null) && (!hitinfo.ColumnXRange.IsEmpty))
            {
                // E.g. for a header spanning 100..160, a press at 157 starts a resize and a press
                // at 130 starts a move.
                if (Math.Abs(e.X - hitinfo.ColumnXRange.End) <= 5)
                {
                    mLadder.Cursor = Cursors.VSplit;
                    // dragging the size of the column
                    mLadder.SetMouseHandler(new ColumnDragSizeMouseHandler(mLadder, hitinfo.Column,
                        hitinfo.ColumnXRange, e.X));
                }
                else
                {
                    //handles dragging the i-th column to the j-th position
                    mLadder.SetMouseHandler(new ColumnDragMoveMouseHandler(mLadder, hitinfo.Column,
                        hitinfo.ColumnXRange, e.X));
                }
            }
            else if (hitinfo.InLadder && hitinfo.HitPrice != null && hitinfo.Column != null)
            {
                mMouseDownOnLadder = true;
                if (!APIPlus.Settings.MouseDownTrading && mLadder.LadderProperties.AutoTrackMode == AutoTrackMode.Centered)
                {
                    mLadder.SuspendUpdates();
                }
            }
        }
        else
        {
            // Non-left buttons skip header handling and only check for a ladder cell.
            HitInfo hitinfo = mLadder.ComputeHitInfo(e.X, e.Y);
            if (hitinfo.InLadder && hitinfo.HitPrice != null && hitinfo.Column != null)
            {
                mMouseDownOnLadder = true;
                if (!APIPlus.Settings.MouseDownTrading && mLadder.LadderProperties.AutoTrackMode == AutoTrackMode.Centered)
                {
                    mLadder.SuspendUpdates();
                }
            }
        }
    }

    public void MouseUp(MouseEventArgs e)
    {
        // Same conditions as in MouseDown, so this resume pairs with the earlier suspend.
        if (!APIPlus.Settings.MouseDownTrading && mLadder.LadderProperties.AutoTrackMode == AutoTrackMode.Centered && mMouseDownOnLadder)
        {
            mLadder.ResumeUpdates();
        }
        mMouseDownOnLadder = false;
    }

    public void MouseLeave(EventArgs e)
    {
    }

    public void Abort()
    {
    }

    public void Paint(Graphics g)
    {
    }
}
