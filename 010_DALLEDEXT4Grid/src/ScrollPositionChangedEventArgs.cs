/*
 * Read-only snapshot of horizontal and vertical scroll positions and their limits, set once in the
 * constructor.
 */
using System;

namespace DALLEDEX.T4Grid;

public class ScrollPositionChangedEventArgs : EventArgs
{
    private int mHScrollPos;
    private int mHScrollLimit;
    private int mVScrollPos;
    private int mVScrollLimit;

    internal ScrollPositionChangedEventArgs(
        int hpos,
        int hlim,
        int vpos,
        int vlim)
    {
        mHScrollPos = hpos;
        mHScrollLimit = hlim;
        mVScrollPos = vpos;
        mVScrollLimit = vlim;
    }

    public int HScrollPos => mHScrollPos;

    public int HScrollLimit => mHScrollLimit;

    public int VScrollPos => mVScrollPos;

    public int VScrollLimit => mVScrollLimit;
}
