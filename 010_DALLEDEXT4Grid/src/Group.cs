/*
 * Represents one group of a grouped grid as its first data row plus a nesting level. Every query
 * is answered by the DataManager and its Grouping object at call time, so member rows, child
 * groups, group values and collapsed state are recomputed on each access. Collapsing or expanding
 * is handed back to the DataManager.
 */
using DALLEDEX.T4Grid.GridData;

namespace DALLEDEX.T4Grid;

public class Group
{
    private DataManager mDataMgr;
    private IDataRow mGroupRow;
    private int mGroupLevel;

    internal Group(
        DataManager mgr,
        IDataRow grouprow,
        int level)
    {
        mDataMgr = mgr;
        mGroupRow = grouprow;
        mGroupLevel = level;
    }

    public GridRow GroupRow => new GridRow(mDataMgr.Grid, mGroupRow);

    public int GroupLevel => mGroupLevel;

    public object[] GroupValues => mDataMgr.Grouping.GetGroupValues(mGroupRow, mGroupLevel);

    public System.Collections.Generic.IEnumerable<GridRow> Rows
    {
        get
        {
            // The row list is fetched lazily, when enumeration starts, so it reflects the data at
            // that moment.
            foreach (IDataRow drow in mDataMgr.GetGroupRows(mGroupRow, mGroupLevel))
                yield return new GridRow(mDataMgr.Grid, drow);
        }
    }

    public System.Collections.Generic.IEnumerable<Group> Groups
    {
        get
        {
            // Splits this group's rows into child groups by comparing each row's next-level id
            // with the previous row's, so rows sharing an id must be adjacent; ids A, A, B, A
            // yield three child groups, each starting at its first row.
            GroupId prevgid = null;

            foreach (IDataRow drow in mDataMgr.GetGroupRows(mGroupRow, mGroupLevel))
            {
                GroupId rgid = mDataMgr.Grouping.GetGroupLevelId(drow, mGroupLevel + 1);

                if (prevgid == null || !rgid.Equals(prevgid))
                {
                    yield return new Group(mDataMgr, drow, mGroupLevel + 1);

                    prevgid = rgid;
                }
            }
        }
    }

    public GroupState GroupState
    {
        get
        {
            return mDataMgr.Grouping.IsCollapsed(
                mDataMgr.Grouping.GetGroupLevelId(
                    mGroupRow,
                    mGroupLevel))
                ? GroupState.Collapsed
                : GroupState.Expanded;
        }

        set
        {
            // Any value other than Collapsed expands the group.
            if (value == GroupState.Collapsed)
                mDataMgr.XXXCollapseGroup(mGroupRow, mGroupLevel);
            else
                mDataMgr.XXXExpandGroup(mGroupRow, mGroupLevel);
        }
    }

    public override string ToString()
    {
        return string.Format("Group Level: {0}, {1}",
            mGroupLevel,
            mGroupRow.ToString());
    }
}
