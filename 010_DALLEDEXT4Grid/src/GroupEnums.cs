namespace DALLEDEX.T4Grid
{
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
        SingleExpandedGroup = 4,
        NonGroupsOnly = 5,
        On = RowGrouping,
        ExpandoColHeaders = 6,
        SortAndMove = 7,
        Default = NoGrouping,
        Custom = 8,
        GroupPerWorksheet = 9,
        AllGroups = RowGrouping,
        Highlight = 10,
        OnTopBold = 11,
        SingleColumn = RowGrouping,
        DatasourceDefined = 12,
        ExplorerMode = 13,
    }

    public enum GroupCollapseMode
    {
        DefaultExpanded = 0,
        GroupCollapsed = 1,
        None = DefaultExpanded,
        Both = 2,
        Default = DefaultExpanded,
        SingleGroup = 3,
        MultipleGroups = 4,
        UseParentTrigger = 5,
        Expanded = DefaultExpanded,
        PlusMinus = 6,
        KeyCode = 7,
        Off = DefaultExpanded,
        Auto = 8,
        Procedural = 9,
        Toggle = 10,
        Mouse_And_Keys = 11,
        UserCollapse = GroupCollapsed,
        Collapse = GroupCollapsed,
        ExpandAll = DefaultExpanded,
        Contents = 12,
        Click = 13,
        Partial = 14,
        Disabled = DefaultExpanded,
        Independent = 15,
        TopLevelOnly = 16,
        RowAndColumn = 17,
    }

    public enum GroupState
    {
        Expanded = 0,
        Collapsed = 1,
    }
}
