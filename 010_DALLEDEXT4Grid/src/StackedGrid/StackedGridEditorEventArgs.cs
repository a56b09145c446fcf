/*
 * Carries the view row, the column and the cell's value before and after an edit, all fixed when
 * the object is built. The class does not derive from EventArgs.
 */
using System;
using System.Windows.Forms;

namespace DALLEDEX.T4Grid.StackedGrid
{
    public class StackedGridEditorEventArgs
    {
        internal StackedGridEditorEventArgs(
                StackedGridViewRow row,
                StackedGridColumn col,
                Object oldvalue,
                Object newvalue) 
        {
            this.ViewRow = row;
            this.Column = col;
            this.OldValue = oldvalue;
            this.NewValue = newvalue;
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

        public Object OldValue
        {
            get;
            private set;
        }

        public Object NewValue
        {
            get;
            private set;
        }

    }
}
