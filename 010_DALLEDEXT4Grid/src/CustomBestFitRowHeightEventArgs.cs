/*
 * Event data through which a handler can override a row's best-fit height. The grid supplies a
 * callback that computes its own default height. DefaultBestHeight runs that callback only on
 * first read and caches the result. BestHeight and Handled are plain settable values with no
 * validation. They start at 0 and false.
 */
using System;

namespace DALLEDEX.T4Grid
{
    public class CustomBestFitRowHeightEventArgs : EventArgs
    {
        private readonly T4Grid mGrid;
        private readonly GridRow mRow;
        private int mBestHeight;
        private bool mHandled;
        private int? mDefaultBestHeight = null;
        private Func<int> mComputeDefaultHeight;
        internal CustomBestFitRowHeightEventArgs(T4Grid grid, GridRow row, Func<int> computeDefaultHeight)
        {
            mGrid = grid;
            mRow = row;
            mComputeDefaultHeight = computeDefaultHeight;
        }
        public T4Grid Grid
        {
            get
            {
                return mGrid;
            }
        }
        public GridRow Row
        {
            get
            {
                return mRow;
            }
        }
        /// <summary>
        /// If no handler reads this, the default is never computed. If the callback throws, the
        /// field stays null and the next read tries again.
        /// </summary>
        public int DefaultBestHeight
        {
            get
            {
                if (mDefaultBestHeight == null)
                {
                    mDefaultBestHeight = mComputeDefaultHeight();
                }
                return mDefaultBestHeight.Value;
            }
        }
        public int BestHeight
        {
            get
            {
                return mBestHeight;
            }
            set
            {
                mBestHeight = value;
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
