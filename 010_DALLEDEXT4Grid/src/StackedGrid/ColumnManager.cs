using DALLEDEX.T4Grid.GridData;
using DALLEDEX.T4Grid.Util;
using System;
using System.Collections;
using System.Collections.Generic;

namespace DALLEDEX.T4Grid.StackedGrid
{
    /// <summary>
    /// Triggered by change events to a column. Carries specific infomation about what cange it was.
    /// <seealso cref="StackedGridColumnCollection"/>
    /// </summary>
    public class StackedGridColumnChangedEventArgs : EventArgs
    {
        public readonly StackedGridColumn Column;
        internal StackedGridColumnChangedEventArgs(StackedGridColumn col)
        {
            Column = col;
        }
    }

    /// <summary>
    /// Contains, manages, keeps track of a single level of Columns for a StackedGrid
    /// </summary>
    public class StackedGridColumnCollection : IEnumerable<StackedGridColumn>
    {

        /// <summary>
        /// Stores the level of hierarchy and the gutter for this collection.
        /// </summary>
        internal StackedGridColumnCollection(int level, int gutter)
        {
            Level = level;
            Gutter = gutter;
        }

        /// <summary>
        /// How tall the header is for this level of the hierarchy.
        /// </summary>
        public int ColumnHeaderHeight { get; set; }

        internal ColumnHeaderOptions ColumnHeaderOptions { get; set; }

        /// <summary>
        /// The level of hierarchy
        /// </summary>
        public int Level { get; private set; }

        /// <summary>
        /// Columns in the first (0ith) level are rendered with a bit of space between them.
        /// </summary>
        public int Gutter { get; set; }
        /// <summary>
        /// Returns the number of columns configured for this level of hierarchy
        /// </summary>
        public int Count { get => mColumns.Count; }
        /// <summary>
        /// Returns the column associates with the given name.
        /// </summary>
        /// <param name="colname">Esoteric name for the column</param>
        /// <returns>A column, possibly null</returns>
        public StackedGridColumn this[string colname]
        {
            get
            {
                StackedGridColumn col;
                if (mColumnsByName.TryGetValue(colname, out col)) return col;
                return null;
            }
        }

        /// <summary>
        /// Get a column by index.
        /// </summary>
        /// <param name="index">Index must be >=0 and less than <see>
        ///         <cref>Count</cref>
        ///     </see>
        /// </param>
        /// <returns></returns>
        public StackedGridColumn this[int index]
        {
            get
            {
                // Out-of-range indexes return null rather than throwing.
                if (index >= 0 && index < mColumns.Count)
                {
                    return mColumns[index];
                }
                return null;
            }
        }

        /// <summary>
        /// Returns true if this level contains a column by the given name.
        /// </summary>
        /// <param name="colname"></param>
        /// <returns></returns>
        public bool Contains(string colname)
        {
            return mColumnsByName.ContainsKey(colname);
        }
        /// <summary>
        /// Returns true if the specified column is present in this collection.
        /// </summary>
        /// <param name="col"></param>
        /// <returns></returns>
        public bool Contains(StackedGridColumn col)
        {
            return mColumns.Contains(col);
        }
        /// <summary>
        /// Determines whether this object sorts the rows of a data source. In a stacked grid we don't want a change on one level to override another level's sorts.
        /// </summary>
        /// <param name="col"></param>
        /// <param name="dir"></param>
        /// <param name="preserveSort"></param>
        internal void SortColum(StackedGridColumn col, SortDirection dir, bool preserveSort)
        {
            // Clearing a column's sort leaves other columns' sort indexes as they are, so indexes
            // may have gaps; GetRowSort only relies on their order.
            if (dir == SortDirection.None)
            {
                col.SortDirection = dir;
                col.SortIndex = 0;
                return;
            }
            if (preserveSort)
            {
                // With preserveSort the column is appended after the highest existing sort index;
                // a column already sorted gets moved to the end.
                int max = 0;
                foreach (StackedGridColumn c in mColumns)
                {
                    if (c.SortDirection != SortDirection.None)
                    {
                        max = Math.Max(max, c.SortIndex);
                    }
                }
                col.SortDirection = dir;
                col.SortIndex = ++max;  // add this one to the end of the list.
            }
            else
            {
                // reset them all.
                foreach (StackedGridColumn c in mColumns)
                {
                    c.SortDirection = SortDirection.None;
                    c.SortIndex = 0;
                }
                col.SortDirection = dir;
                col.SortIndex = 0;
            }
        }

        internal List<RowSort> GetRowSort()
        {
            var list = new List<StackedGridColumn>();
            foreach (StackedGridColumn c in mColumns)
            {
                if (c.SortDirection != SortDirection.None)
                {
                    list.Add(c);
                }
            }
            // A stable sort keeps columns with equal sort indexes in their collection order.
            CollectionUtil.StableSortInPlace(list, (a, b) => a.SortIndex.CompareTo(b.SortIndex));
            var rowsort = new List<RowSort>();
            foreach (StackedGridColumn c in list)
            {
                // Each sort key is tied to the column's data index, not its position in the grid.
                rowsort.Add(new RowSort(c.DataIndex, c.SortDirection));
            }
            return rowsort;
        }


        /// <summary>
        /// Adds a pointer to the column to this collection. The column will live on (must call Remove to get rid of it)
        /// </summary>
        /// <param name="col"></param>
        internal void Add(StackedGridColumn col)
        {
            mColumns.Add(col);
            // Names must be unique per level; a duplicate throws here after the column was already
            // added to the list, leaving the two out of step.
            mColumnsByName.Add(col.Name, col);
            ResetColumnDisplayIndexes();
        }
        /// <summary>
        /// Removes a pointer to this column from this collection
        /// </summary>
        /// <param name="col"></param>
        internal void Remove(StackedGridColumn col)
        {
            mColumns.Remove(col);
            mColumnsByName.Remove(col.Name);
            ResetColumnDisplayIndexes();
        }

        /// <summary>
        /// Display indexes of the removed columns are not reset.
        /// </summary>
        internal void Clear()
        {
            mColumns.Clear();
            mColumnsByName.Clear();
        }

        /// <summary>
        /// Make this column visible or hidden.
        /// </summary>
        /// <param name="col">The column in question, must already be in this collection.</param>
        /// <param name="visible">Wheter this column shoud be visible</param>
        internal void SetColumnVisible(StackedGridColumn col, bool visible)
        {
            // Display indexes are renumbered only when visibility actually changes.
            if (col.Visible == visible) return;
            col.SetVisible(visible);
            ResetColumnDisplayIndexes();
        }

        /// <summary>
        /// Force the given column to be displayed at the give index. For example, if the column is currently displayed at index 3, calling this method and pushing it to 
        /// index 0 causes the display order to be:
        ///     Coll0 Coll1 Coll2 Coll3  -- Before
        ///     Coll3 Coll0 Coll1 Coll2  -- After
        /// </summary>
        /// <param name="col">The column to move</param>
        /// <param name="newindex">Where to move it</param>
        internal void MoveColumn(StackedGridColumn col, int newindex)
        {
            // newindex is a display index among visible columns; out-of-range or hidden targets
            // are ignored.
            if (newindex < 0 || newindex > GetMaxDisplayIndex()) return;
            // get the array index
            int arraydest = GetArrayIndexFromDisplayIndex(newindex);
            if (arraydest == -1) return;
            // Removal happens before insertion at the target's old array index, so moving right
            // lands the column just after the target.
            mColumns.Remove(col);
            mColumns.Insert(arraydest, col);
            ResetColumnDisplayIndexes();
        }

        /// <summary>
        /// Visible columns are numbered 0, 1, 2 in list order; hidden columns get -1.
        /// </summary>
        void ResetColumnDisplayIndexes()
        {
            int index = 0;
            foreach (StackedGridColumn col in mColumns)
            {
                if (col.Visible)
                {
                    col.DisplayIndex = index++;
                }
                else
                {
                    col.DisplayIndex = -1;
                }
            }
        }

        int GetArrayIndexFromDisplayIndex(int dispindex)
        {
            if (dispindex < 0) return -1;
            for (int ix = 0; ix < mColumns.Count; ix++)
            {
                if (mColumns[ix].DisplayIndex == dispindex) return ix;
            }
            return -1;
        }

        int GetMaxDisplayIndex()
        {
            // The loop stops before index 0, so with a single column this returns -1 and
            // MoveColumn rejects every move.
            for (int ix = mColumns.Count - 1; ix > 0; ix--)
            {
                if (mColumns[ix].DisplayIndex >= 0)
                {
                    return mColumns[ix].DisplayIndex;
                }
            }
            return -1;
        }
        internal int TotalVisibleColumnWidth()
        {
            int width = 0;
            foreach (StackedGridColumn col in mColumns)
            {
                if (col.Visible) width += col.Width;
            }
            // The gutter is added once per level, even when no column is visible.
            return width + Gutter;
        }



        Dictionary<string, StackedGridColumn> mColumnsByName = new Dictionary<string, StackedGridColumn>();

        List<StackedGridColumn> mColumns = new List<StackedGridColumn>();

        #region IEnumerable<StackedGridColumn> Members

        /// <summary>
        /// THe standard enumerator pattern.
        /// </summary>
        /// <returns></returns>
        public IEnumerator<StackedGridColumn> GetEnumerator()
        {
            return mColumns.GetEnumerator();
        }

        #endregion

        #region IEnumerable Members

        IEnumerator IEnumerable.GetEnumerator()
        {
            return mColumns.GetEnumerator();
        }

        #endregion
    }
}
