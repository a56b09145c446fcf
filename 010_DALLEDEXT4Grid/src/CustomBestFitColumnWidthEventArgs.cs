/*
 * Event data through which a handler can override a column's best-fit width. The grid supplies a
 * callback that computes its own default width. DefaultBestWidth runs that callback only on first
 * read and caches the result. BestWidth and Handled are plain settable values with no validation.
 * They start at 0 and false.
 */
using System;

namespace DALLEDEX.T4Grid
{
    public class CustomBestFitColumnWidthEventArgs : EventArgs
    {
        private readonly T4Grid mGrid;
        private readonly GridColumn mColumn;
        private int mBestWidth;
        private bool mHandled;
        private int? mDefaultBestWidth = null;
        private Func<int> mComputeDefaultWidth;

        internal CustomBestFitColumnWidthEventArgs(T4Grid grid, GridColumn column, Func<int> computeDefaultWidth)
        {
            mGrid = grid;
            mColumn = column;
            mComputeDefaultWidth = computeDefaultWidth;
        }
        public T4Grid Grid
        {
            get
            {
                return mGrid;
            }
        }
        public GridColumn Column
        {
            get
            {
                return mColumn;
            }
        }
        /// <summary>
        /// If no handler reads this, the default is never computed. If the callback throws, the
        /// field stays null and the next read tries again.
        /// </summary>
        public int DefaultBestWidth
        {
            get
            {
                if (mDefaultBestWidth == null)
                {
                    mDefaultBestWidth = mComputeDefaultWidth();
                }
                return mDefaultBestWidth.Value;
            }
        }
        public int BestWidth
        {
            get
            {
                return mBestWidth;
            }
            set
            {
                mBestWidth = value;
            }
        }
        public bool Handled
        {
            get
            {
                return mHandled;
            }
            set
            {
                mHandled = value;
            }
        }
    }
}
