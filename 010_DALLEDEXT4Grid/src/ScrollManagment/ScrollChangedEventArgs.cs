/*
 * Read-only event payload holding both the horizontal and the vertical scroll position, captured
 * together when a scroll change is reported.
 */
using System;

namespace DALLEDEX.T4Grid.ScrollManagment
{
    internal class ScrollChangedEventArgs : EventArgs
    {
        int mHScrollPos;
        int mVScrollPos;

        internal ScrollChangedEventArgs(int hpos, int vpos)
        {
            mHScrollPos = hpos;
            mVScrollPos = vpos;
        }

        public int HScrollPos => mHScrollPos;

        public int VScrollPos => mVScrollPos;
    }
}
