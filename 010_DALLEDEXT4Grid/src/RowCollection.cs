/*
 * Presents the data manager's row list as GridRow objects, creating a new wrapper on each index
 * access or enumeration step. Counts, lookups and synchronization come straight from the data
 * manager.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using DALLEDEX.T4Grid.GridData;

namespace DALLEDEX.T4Grid;

public class RowCollection :
    IEnumerable<GridRow>,
    IEnumerable,
    ICollection
{
    private T4Grid mGrid;
    private DataManager mDataMgr;

    internal RowCollection(T4Grid grid, DataManager datamgr)
    {
        mGrid = grid;
        mDataMgr = datamgr;
    }

    public VisibleRowCollection VisibleRows => new VisibleRowCollection(mGrid, mDataMgr);

    public GridRow this[int index] => new GridRow(mGrid, (DataRow)mDataMgr.GridRows[index]);

    public bool Contains(GridRow row)
    {
        // A null row throws NullReferenceException when its DataRow is read; IndexOf behaves the
        // same way.
        return mDataMgr.GridRows.ContainsRow(row.DataRow);
    }

    public void Clear()
    {
        mGrid.ClearRows();
    }

    public int IndexOf(GridRow row)
    {
        return mDataMgr.GridRows.IndexOf(row.DataRow);
    }

    #region ICollection Members

    public bool IsSynchronized => mDataMgr.GridRows.IsSynchronized;

    public int Count => mDataMgr.RowCount;

    /// <summary>
    /// Fills the array with the data manager's own row objects, not the GridRow wrappers that the
    /// indexer and enumerator return.
    /// </summary>
    public void CopyTo(System.Array array, int index)
    {
        mDataMgr.GridRows.CopyTo(array, index);
    }

    public object SyncRoot => mDataMgr.GridRows.SyncRoot;

    #endregion
    #region IEnumerable Members

    IEnumerator IEnumerable.GetEnumerator()
    {
        return new GridRowEnumerator(mGrid, mDataMgr.GridRows.GetEnumerator());
    }

    #endregion

    public IEnumerator<GridRow> GetEnumerator()
    {
        return new GridRowEnumerator(mGrid, mDataMgr.GridRows.GetEnumerator());
    }
}
