/*
 * Wraps a non-generic enumerator over data rows and yields GridRow objects bound to one grid,
 * passing MoveNext and Reset straight through to the wrapped enumerator.
 */
using DALLEDEX.T4Grid.GridData;

namespace DALLEDEX.T4Grid;

public class GridRowEnumerator :
    System.Collections.Generic.IEnumerator<GridRow>,
    System.Collections.IEnumerator,
    System.IDisposable
{
    private T4Grid mGrid;
    private System.Collections.IEnumerator mDataEnum;

    internal GridRowEnumerator(T4Grid grid, System.Collections.IEnumerator dataenumerator)
    {
        mGrid = grid;
        mDataEnum = dataenumerator;
    }

    #region IEnumerator Members

    public void Dispose()
    {
    }

    public void Reset()
    {
        mDataEnum.Reset();
    }

    /// <summary>
    /// Each read builds a new GridRow, so two reads give distinct wrapper objects; an item that is
    /// not a DataRow throws InvalidCastException here.
    /// </summary>
    public GridRow Current => new GridRow(mGrid, (DataRow)mDataEnum.Current);

    object System.Collections.IEnumerator.Current => new GridRow(mGrid, (DataRow)mDataEnum.Current);

    public bool MoveNext()
    {
        return mDataEnum.MoveNext();
    }

    #endregion
}
