/*
 * Declares the grouping enums: how rows are grouped, how collapse state is recorded and the state
 * of a single group. As in the grid's other enums, many names alias a few values. GroupMode has
 * only four distinct values, 0 to 3.
 */
namespace DALLEDEX.T4Grid
{
    /// <summary>
    /// Default, None and Disabled are NoGrouping (0). Many other names, such as On and
    /// SingleColumn, resolve to RowGrouping (1).
    /// </summary>
    public enum GroupMode
    {
        NoGrouping = 0,
        RowGrouping = 1,
        MergeGrouping = 2,
        SortedMergeGrouping = 3,
        None = NoGrouping,
        Disabled = NoGrouping,
        SingleGroup = RowGrouping,
        SingleLevel = RowGrouping,
        GroupColumn = RowGrouping,
        SingleExpandedGroup = NoGrouping,
        NonGroupsOnly = NoGrouping,
        On = RowGrouping,
        ExpandoColHeaders = RowGrouping,
        SortAndMove = RowGrouping,
        Default = NoGrouping,
        Custom = RowGrouping,
        GroupPerWorksheet = NoGrouping,
        AllGroups = RowGrouping,
        Highlight = NoGrouping,
        OnTopBold = RowGrouping,
        SingleColumn = RowGrouping,
        DatasourceDefined = RowGrouping,
        ExplorerMode = RowGrouping,
    }

    /// <summary>
    /// How group collapse state is kept: GroupCollapsed tracks the collapsed groups (groups start
    /// expanded, hence DefaultExpanded); GroupExpanded tracks the expanded ones (groups start
    /// collapsed).
    /// </summary>
    public enum GroupCollapseMode
    {
        GroupCollapsed = 0,
        GroupExpanded = 1,
        DefaultExpanded = GroupCollapsed,
        None = GroupCollapsed,
        Both = 2,
        Default = GroupCollapsed,
        SingleGroup = 3,
        MultipleGroups = 4,
        UseParentTrigger = 5,
        Expanded = GroupCollapsed,
        PlusMinus = 6,
        KeyCode = 7,
        Off = GroupCollapsed,
        Auto = 8,
        Procedural = 9,
        Toggle = 10,
        Mouse_And_Keys = 11,
        UserCollapse = GroupCollapsed,
        /// <summary>
        /// Collapse is the only alias of GroupExpanded (1). The other names alias GroupCollapsed
        /// (0) or take their own values from 2 to 17.
        /// </summary>
        Collapse = GroupExpanded,
        ExpandAll = GroupCollapsed,
        Contents = 12,
        Click = 13,
        Partial = 14,
        Disabled = GroupCollapsed,
        Independent = 15,
        TopLevelOnly = 16,
        RowAndColumn = 17,
    }

    public enum GroupState
    {
        /// <summary>
        /// Expanded is 0, so a GroupState that is never set reads as expanded.
        /// </summary>
        Expanded = 0,
        Collapsed = 1,
    }
}
