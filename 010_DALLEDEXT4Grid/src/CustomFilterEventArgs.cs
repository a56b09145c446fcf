/*
 * Event data letting a handler decide whether a row is filtered. Filtered starts with the value
 * the grid passed in and can be overwritten.
 */
using System;

namespace DALLEDEX.T4Grid
{
    public class CustomFilterEventArgs : EventArgs
    {
        GridRow mGridRow;
        bool mIsFiltered;

        internal CustomFilterEventArgs(GridRow row, bool filtered)
        {
            mGridRow = row;
            mIsFiltered = filtered;
        }

        public GridRow Row
        {
            get
            {
                return mGridRow;
            }
        }

        public bool Filtered
        {
            get
            {
                return mIsFiltered;
            }
            set
            {
                mIsFiltered = value;
            }
        }
    }
}
