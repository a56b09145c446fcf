/*
 * Passes a stacked-grid view row and its expanded state; the row is fixed, while Expanded can be
 * changed by a handler.
 */
using System;

namespace DALLEDEX.T4Grid.StackedGrid;

public class StackedGridRowCollapseToggledEventArgs : EventArgs
{
    internal StackedGridRowCollapseToggledEventArgs(
        StackedGridViewRow row,
        bool expanded)
    {
        ViewRow = row;
        Expanded = expanded;
    }

    public StackedGridViewRow ViewRow { get; }
    public bool Expanded { get; set; }
}
