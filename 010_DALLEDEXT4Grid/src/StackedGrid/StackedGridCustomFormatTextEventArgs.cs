/*
 * Event data that lets a handler change the text shown for one cell. It carries the row, the
 * column and the raw value, and FormattedValue starts as the text passed to the constructor.
 */
using System;


namespace DALLEDEX.T4Grid.StackedGrid
{
    public class StackedGridCustomFormatTextEventArgs : EventArgs
    {
        internal StackedGridCustomFormatTextEventArgs(
                StackedGridViewRow gridrow,
                StackedGridColumn column,
                Object objvalue,
                string formattedvalue)
        {
            ViewRow = gridrow;
            Column = column;
            Value = objvalue;
            FormattedValue = formattedvalue;
        }

        public StackedGridViewRow ViewRow
        {
            get;
            private set;
        }

        public StackedGridColumn Column
        {
            get;
            private set;
        }

        public Object Value
        {
            get;
            private set;
        }

        /// <summary>
        /// The only writable property; the handler assigns a new string here to replace the text.
        /// </summary>
        public string FormattedValue
        {
            get;
            set;
        }
    }

}
