/*
 * Event data naming the grid column that changed. Only this assembly creates it.
 */
using System;

namespace DALLEDEX.T4Grid
{
    public class ColumnChangedEventArgs : EventArgs
    {
        public readonly GridColumn Column;
        internal ColumnChangedEventArgs(GridColumn col)
        {
            Column = col;
        }
    }
}
