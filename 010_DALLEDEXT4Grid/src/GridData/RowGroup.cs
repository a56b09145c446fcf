/*
 * Holds the rows of one group, identified by GroupId, together with the group's expanded state,
 * which starts as true.
 */
using System.Collections.Generic;

namespace DALLEDEX.T4Grid.GridData;


internal class RowGroup
{
    public readonly GroupId GroupId;

    public RowGroup(GroupId grpid)
    {
        this.GroupId = grpid;
    }

    public bool Expanded
    {
        get
        {
            return mExpanded;
        }

        set
        {
            mExpanded = value;
        }
    }

    /// <summary>
    /// Rows are keyed by RowId, so adding a row whose id is already present replaces the earlier
    /// entry instead of duplicating it.
    /// </summary>
    public void AddRow(IDataRow row)
    {
        mRows[row.RowId] = row;
    }

    public void RemoveRow(IDataRow row)
    {
        if (mRows.ContainsKey(row.RowId))
            mRows.Remove(row.RowId);
    }

    public int RowCount
    {
        get { return mRows.Count; }
    }

    public IEnumerable<IDataRow> Rows
    {
        get { return mRows.Values; }
    }


    #region Member Vars

    Dictionary<uint, IDataRow> mRows = new();
    bool mExpanded = true;

    #endregion
}
