/*
 * Describes a row's scroll rectangle and vertical position, together with an offset point.
 */
using System;
using System.Drawing;

namespace DALLEDEX.T4Grid;

public class RowOffsetEventArgs : System.EventArgs
{
    public readonly GridRow Row;
    /// <summary>
    /// Unlike the other fields, Offset is writable, so a handler can replace it or change X or Y
    /// alone in place.
    /// </summary>
    public Point Offset;
    public readonly System.Drawing.Rectangle ScrollRect;
    public readonly int RowYPos;

    internal RowOffsetEventArgs(
        GridRow row,
        Point offset,
        System.Drawing.Rectangle scrollRect,
        int rtop)
    {
        Row = row;
        Offset = offset;
        ScrollRect = scrollRect;
        RowYPos = rtop;
    }
}
