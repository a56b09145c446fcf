/*
 * Event data letting a handler choose which editor edits a cell. Editor starts as the editor the
 * grid passed in and may be replaced.
 */
using System;
using DALLEDEX.T4Grid.UserEdit;

namespace DALLEDEX.T4Grid
{
    public class CustomGridCellEditorEventArgs : EventArgs
    {
        T4Grid mGrid;
        GridRow mGridRow;
        GridColumn mGridColumn;
        IGridEditor mEditor;

        internal CustomGridCellEditorEventArgs(T4Grid grid, GridRow row, GridColumn col, IGridEditor editor)
        {
            mGrid = grid;
            mGridRow = row;
            mGridColumn = col;
            mEditor = editor;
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

        public IGridEditor Editor
        {
            get
            {
                return mEditor;
            }
            set
            {
                // Null is accepted. A non-null editor must already be in the grid's editor
                // collection, otherwise ArgumentException is thrown and the previous editor stays
                // in place.
                if (value != null && mGrid.ContainsEditor(value) == false) throw new ArgumentException("T4Grid::CustomGridCellEditor: Editor must alreay be added to the grid's editor collection.", "Editor");
                mEditor = value;
            }
        }
    }
}
