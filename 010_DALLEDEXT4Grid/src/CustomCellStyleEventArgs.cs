/*
 * Passes a cell's row, column, Style object and focus, selection and printing flags to handlers.
 * Every property is read-only, so a handler can change the cell's look only by changing the Style
 * instance it is given.
 */
using System;

namespace DALLEDEX.T4Grid
{
    public class CustomCellStyleEventArgs : EventArgs
    {
        GridRow mGridRow;
        GridColumn mGridColumn;
        Style mStyle;
        bool mIsFocused, mIsSelected;
        bool mPrinting;

        /// <summary>
        /// This form leaves mPrinting at its default false, so IsPrinting reports false. The
        /// six-argument constructor sets it explicitly.
        /// </summary>
        internal CustomCellStyleEventArgs(GridRow gridrow, GridColumn column, Style style, bool isfocused, bool isselected)
        {
            mGridRow = gridrow;
            mGridColumn = column;
            mStyle = style;
            mIsFocused = isfocused;
            mIsSelected = isselected;
        }

        internal CustomCellStyleEventArgs(GridRow gridrow, GridColumn column, Style style, bool isfocused, bool isselected,bool printing) {
            mGridRow = gridrow;
            mGridColumn = column;
            mStyle = style;
            mIsFocused = isfocused;
            mIsSelected = isselected;
            mPrinting = printing;
        }

        public GridRow Row
        {
            get
            {
                return mGridRow;
            }
        }

        public GridColumn Column
        {
            get
            {
                return mGridColumn;
            }
        }

        public Style Style
        {
            get
            {
                return mStyle;
            }
        }

        public bool IsFocused
        {
            get
            {
                return mIsFocused;
            }
        }

        public bool IsSelected
        {
            get
            {
                return mIsSelected;
            }
        }

        public bool IsPrinting {
            get {
                return mPrinting;
            }
        }
    }
}
