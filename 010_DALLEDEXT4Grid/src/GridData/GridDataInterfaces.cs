using System;
using System.Collections;

namespace DALLEDEX.T4Grid.GridData
{
    /// <summary>
    /// A row held by the grid's data manager: its id, its data object, its display metrics and
    /// grouping state. Negative indexes of the indexer read the GridDataIndex metadata.
    /// </summary>
    public interface IDataRow : SortedCollection.ITreeItem
    {
        uint RowId { get; set; }
        IGridDataObject RowData { get; set; }
        int Height { get; set; }
        int GroupedHeight { get; set; }
        bool IsVisible { get; set; }
        int StartsGroup { get; set; }
        int ManualSortIndex { get; set; }
        object this[int dataindex] { get; }
    }

    /// <summary>
    /// Negative data indexes that read a row's metadata instead of its fields.
    /// </summary>
    public static class GridDataIndex
    {
        public const int RowId = -1;
        public const int Height = -2;
        public const int StartsGroup = -3;
        public const int GroupedHeight = -4;
        public const int RowObject = -5;
        public const int ManualSortIndex = -6;
    }

    /// <summary>
    /// The sorted collection of displayed rows.
    /// </summary>
    public interface IDisplayRowCollection : ICollection
    {
        void ClearRows();
        void AddRow(IDataRow row);
        void RemoveRow(IDataRow row);
        bool ContainsRow(IDataRow row);
        int IndexOf(IDataRow row);
        IDataRow this[int index] { get; }
        int RowCount { get; }
        IDataRow[] ToArray();
        IComparer RowComparer { get; }
        IDataRow GetFirstRow();
        IDataRow GetLastRow();
        IDataRow[] GetRowsBetween(IDataRow row1, IDataRow row2);
        IDataRow GetNextRow(IDataRow row);
        IDataRow GetPreviousRow(IDataRow row);
        int TotalHeight { get; }
        int GetHeightToRow(IDataRow row);
        IDataRow[] GetRowRange(ref int offset, int height);
    }

    /// <summary>
    /// A display row collection that keeps its own group state.
    /// </summary>
    internal interface IGroupedCollection
    {
        void CollapseGroup(IDataRow row, int level);
        void ExpandGroup(IDataRow row, int level);
        void CollapseAllGroups();
        void ExpandAllGroups();
        GroupRowInfo GetGroupRowInfo(IDataRow row, int level);
        int GetGroupRowCount(IDataRow row, int level);
    }
}

namespace DALLEDEX.T4Grid
{
    /// <summary>
    /// Decides whether a row is hidden from display.
    /// </summary>
    public interface IRowFilter
    {
        bool IsFiltered(GridRow row);
    }
}

namespace DALLEDEX.T4Grid.GridData.Buffering
{
    /// <summary>
    /// A buffered change to the grid data, replayed by the data manager when its buffer flushes.
    /// </summary>
    internal interface IBufferItem
    {
        void Execute(DataManager mgr);
        uint RowId { get; }
        void VoidItem();
        bool Voided { get; }
    }
}

namespace DALLEDEX.T4Grid.GridData.SortedCollection
{
    /// <summary>
    /// An item of the display tree: its id, how many items it stands for and its height.
    /// </summary>
    public interface ITreeItem
    {
        uint ItemId { get; }
        int ItemCount { get; }
        int ItemHeight { get; }
    }
}
