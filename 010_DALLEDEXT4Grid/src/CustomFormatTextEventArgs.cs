/*
 * Event data for overriding a cell's display text. The row, column and raw value are read-only.
 * FormattedValue starts as the grid's default string, and a handler can replace it with any value,
 * including null, without validation.
 */
using System;

namespace DALLEDEX.T4Grid
{
    public class CustomFormatTextEventArgs : EventArgs
    {
        GridRow mGridRow;
        GridColumn mGridColumn;
        object mObjectValue;
        string mFormattedValue;

        internal CustomFormatTextEventArgs(GridRow gridrow, GridColumn column, object objvalue, string formattedvalue)
        {
            mGridRow = gridrow;
            mGridColumn = column;
            mObjectValue = objvalue;
            mFormattedValue = formattedvalue;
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

        public object Value
        {
            get
            {
                return mObjectValue;
            }
        }

        public string FormattedValue
        {
            get
            {
                return mFormattedValue;
            }
            set
            {
                mFormattedValue = value;
            }
        }
    }
}
