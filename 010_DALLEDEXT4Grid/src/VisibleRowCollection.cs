using System;
using System.Collections.Generic;
using System.Collections;

namespace DALLEDEX.T4Grid
{
    /// <summary>
    /// RowCollection for GridControl Rows property
    /// </summary>
    public class VisibleRowCollection : IEnumerable<GridRow>
    {
        private T4Grid mGrid;
        private GridData.DataManager mDataMgr;

        internal VisibleRowCollection(T4Grid grid, GridData.DataManager datamgr)
        {
            mGrid = grid;
            mDataMgr = datamgr;
        }

        /// <summary>
        /// Gets the row at the specified index.
        /// </summary>
        /// <param name="index">Index of row.</param>
        /// <returns>GridRow</returns>
        public GridRow this[int index]
        {
            get { return new GridRow(mGrid, (GridData.DataRow)mDataMgr.DisplayRows[index]); }
        }

        /// <summary>
        /// Test if this collection contains the specified row
        /// </summary>
        /// <param name="row">Row to find</param>
        /// <returns>True if the row is in this collection</returns>
        public bool Contains(GridRow row)
        {
            return mDataMgr.DisplayRows.ContainsRow(row.DataRow);
        }

        /// <summary>
        /// Return the position of the row in the collection
        /// </summary>
        /// <param name="row">Row to find</param>
        /// <returns></returns>
        public int IndexOf(GridRow row)
        {
            return mDataMgr.DisplayRows.IndexOf(row.DataRow);
        }

        /// <summary>
        /// Number of rows in collection
        /// </summary>
        public int Count
        {
            get
            {
                return mDataMgr.DisplayRows.RowCount;
            }
        }

        /// <summary>
        /// Enumerator for row collection
        /// </summary>
        /// <returns></returns>
        public IEnumerator<GridRow> GetEnumerator()
        {
            return new GridRowEnumerator(mGrid, mDataMgr.DisplayRows.GetEnumerator());
        }

        /// <summary>
        /// Enumerator for row collection
        /// </summary>
        /// <returns></returns>
        IEnumerator IEnumerable.GetEnumerator()
        {
            return new GridRowEnumerator(mGrid, mDataMgr.DisplayRows.GetEnumerator());
        }
    }
}
