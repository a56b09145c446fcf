using System.Collections.Generic;
using DALLEDEX.T4Grid.StackedGrid.DataModel;

namespace DALLEDEX.T4Grid.StackedGrid
{
    /// <summary>
    /// View-facing wrapper over one model row. The whole subtree of wrappers is built once in the
    /// constructor, so later changes to the model row's child collection do not appear in
    /// ChildRows.
    /// </summary>
    public class StackedGridViewRow
    {
        readonly StackedGridView                                mGridView;

        readonly StackedGridRow                                 mRow;
        readonly List<StackedGridViewRow>                       mChildRows;

        internal StackedGridViewRow(StackedGridRow row, StackedGridView gridView)
        {
            mGridView       = gridView;

            mRow            = row;
            mChildRows      = new List<StackedGridViewRow>();
        
            // A model row with no child collection yields a null ChildRows here, which is what
            // marks a leaf for callers.
            if (mRow.ChildRows != null)
            {
                mChildRows = new List<StackedGridViewRow>();
                foreach (var child in mRow.ChildRows)
                    mChildRows.Add(new StackedGridViewRow(child, mGridView));
            }
            else
                mChildRows = null;
        }

        public bool                                 IsEmpty                     { get { return mRow.IsEmpty; } }
        public RowAddress                           RowAddress                  { get { return mRow.RowAddress; } }

        /// <summary>
        /// Is this row filtered.
        /// </summary>
        public bool                                 IsFiltered                  { get { return mRow.Filtered; } }

        /// <summary>
        /// Is this row expanded and showing the child rows.
        /// </summary>
        public bool                                 IsExpanded                  { get { return mRow.Expanded; } }

        /// <summary>
        /// Get or set the expanded state of this row.
        /// </summary>
        public bool                                 Expanded
        {
            get { return mRow.Expanded; }
            // Only sets the flag on the model row; nothing here rebuilds or refreshes child rows.
            set { mRow.Expanded = value; }
        } 


        /// <summary>
        /// GridData ID of this row.
        /// </summary>
        public object                               RowID                       { get { return mRow.RowID; } }

        /// <summary>
        /// Accesses to the row data of this row.
        /// </summary>
        public object[]                             RowData                     { get { return mRow.RowData; } }

        /// <summary>
        /// Accesses the collection of child rows. Will be null if this is a leaf row and there are no child rows.
        /// </summary>
        public List<StackedGridViewRow>             ChildRows                   { get { return mChildRows; } }

        /// <summary>
        /// Is this row expanded and has rows that would be displayable if the row is expanded.
        /// </summary>
        public bool                                 HasDisplayableChildren      { get { return mRow.HasDisplayableChildren; } }

        /// <summary>
        /// Get the formatted value of the cell intersecting this row a particular column.
        /// </summary>
        /// <param name="column">Column for which the formatted value is needed.</param>
        /// <returns>The formatted cell text.</returns>
        public string                               GetFormattedCellText(StackedGridColumn column)
        {
            // Formatting is left to the grid view, so column formatting rules stay in one place.
            return mGridView.FormattedCellValue(mRow, column);
        }

        /// <summary>
        /// Get the render style for the cell intersecting this row a particular column.
        /// </summary>
        /// <param name="column">Column for which the render style is needed.</param>
        /// <returns>Style to use in rendering the cell.</returns>
        public Style GetCellStyle(StackedGridColumn column)
        {
            return mGridView.GetCellRenderStyle(mRow, column);
        }
    }
}
