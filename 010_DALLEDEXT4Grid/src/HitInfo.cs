using System;
using System.Drawing;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Grid;

/// <summary>
/// Result of a mouse hit test on the grid: the point, the column and row hit, the row's top, the
/// group header level, and flags.
/// </summary>
public class HitInfo
{
    public static HitInfo Empty;

    private System.Drawing.Point mHitPoint;
    private RenderColumn mRenderColumn;
    private GridRow mGridRow;
    private Flags mFlags;
    private int mRowTop;

    /// <summary>
    /// The constructor always overwrites this default with the value passed in.
    /// </summary>
    private int mGroupHeaderLevel = -1;

    static HitInfo()
    {
        // Shared instance with no column or row and no flags. Its group header level is -1, the
        // same as the field default.
        Empty = new HitInfo(
            System.Drawing.Point.Empty,
            null,
            null,
            0, -1, // Rowtop and GroupHeaderLevel
            Flags.Empty);
    }

    internal HitInfo(
        System.Drawing.Point point,
        RenderColumn col,
        GridRow row,
        int rowtop,
        int grphdrlevel,
        Flags flags)
    {
        mHitPoint = point;
        mRenderColumn = col;
        mGridRow = row;
        mFlags = flags;
        mRowTop = rowtop;
        mGroupHeaderLevel = grphdrlevel;
    }

    /// <summary>
    /// Null when no column was hit.
    /// </summary>
    public GridColumn Column => mRenderColumn?.Column;

    internal Range<int> ColumnCellBounds
    {
        get
        {
            // Returns an empty range when no column was hit, so callers need no null check.
            if (mRenderColumn != null)
                return mRenderColumn.CellXBounds;
            else
                return Range<int>.Empty;
        }
    }

    internal Range<int> ColumnHeaderBounds
    {
        get
        {
            if (mRenderColumn != null)
                return mRenderColumn.HeaderXBounds;
            else
                return Range<int>.Empty;
        }
    }

    public bool InColumnHeader => mFlags.HasFlag(Flags.InColumnHeader);

    public bool InRowHeader => mFlags.HasFlag(Flags.InRowHeader);

    public Point Point => mHitPoint;

    public GridRow Row => mGridRow;

    public int RowTop => mRowTop;

    /// <summary>
    /// Indicates whether any portion of a group header row was hit.
    /// </summary>
    public bool InGroupHeader => mGroupHeaderLevel >= 0;

    /// <summary>
    /// Get the level of the group header row that was hit.
    /// The first group level is level 0. If the hit was not within
    /// a group header row, -1 will be returned.
    /// </summary>
    public int GroupHeaderLevel => mGroupHeaderLevel;

    /// <summary>
    /// Indicates whether the group collapse button was hit. This
    /// will be true if and only if mFlags contains the
    /// flag Flags.OnGroupCollapseButton
    /// </summary>
    public bool OnGroupCollapseButton => mFlags.HasFlag(Flags.OnGroupCollapseButton);

    /// <summary>
    /// Bit flags combined with OR. A hit can be in a header and on the collapse button at the same
    /// time.
    /// </summary>
    [Flags]
    internal enum Flags
    {
        Empty = 0,
        InColumnHeader = 1,
        InRowHeader = 2,
        OnGroupCollapseButton = 4,
    }
}
