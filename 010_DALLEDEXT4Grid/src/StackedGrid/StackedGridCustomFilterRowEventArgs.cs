/*
 * Passes a stacked-grid view row and its filtered state; the row is fixed, while Filtered can be
 * changed by a handler.
 */
using System;

namespace DALLEDEX.T4Grid.StackedGrid;

public class StackedGridCustomFilterRowEventArgs : EventArgs
{
    internal StackedGridCustomFilterRowEventArgs(
        StackedGridViewRow row,
        bool filtered)
    {
        ViewRow = row;
        Filtered = filtered;
    }

    public StackedGridViewRow ViewRow { get; }
    public bool Filtered { get; set; }
}
