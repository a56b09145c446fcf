/*
 * Shared base for group-row event arguments. It holds a grid row and group level, and derives
 * group values, member rows and collapsed state from the DataManager on each call.
 */
using System.Collections;
using DALLEDEX.T4Grid.GridData;

namespace DALLEDEX.T4Grid;

public abstract class GroupRowEventArgsBase : System.EventArgs
{
    private DataManager mDataMgr;
    private GridRow mGroupRow;
    private int mGroupLevel;

    internal GroupRowEventArgsBase(
        DataManager mgr, 
        GridRow gridrow,
        int level)
    {
        mDataMgr = mgr;
        mGroupRow = gridrow;
        mGroupLevel = level;
    }

    public GridRow GroupRow => mGroupRow;

    public int GroupLevel => mGroupLevel;

    public object[] GroupValues => mDataMgr.Grouping.GetGroupValues(
        mGroupRow.DataRow, mGroupLevel);

    /// <summary>
    /// Builds a new array on each call by wrapping every data row of the group in a GridRow; an
    /// empty group gives an empty array, and a row that is not a DataRow throws
    /// InvalidCastException at the loop cast.
    /// </summary>
    public GridRow[] GetGroupRows()
    {
        System.Collections.ArrayList groupdatarows =
            new System.Collections.ArrayList(
            mDataMgr.GetGroupRows(mGroupRow.DataRow, mGroupLevel));
        System.Collections.ArrayList gridrows =
            new System.Collections.ArrayList();

        foreach (DataRow gdr in groupdatarows)
        {
            gridrows.Add(new GridRow(mDataMgr.Grid, gdr));
        }

        return (GridRow[])gridrows.ToArray(typeof(GridRow));
    }

    /// <summary>
    /// Recomputed on every read, so it gives the state at that moment rather than when the event
    /// was raised.
    /// </summary>
    public bool GroupCollapsed
    {
        get => mDataMgr.Grouping.IsCollapsed(
            mDataMgr.Grouping.GetGroupLevelId(
            mGroupRow.DataRow, mGroupLevel));
    }
}
