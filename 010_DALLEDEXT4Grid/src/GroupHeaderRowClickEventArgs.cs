using System.Drawing;
using DALLEDEX.T4Grid.GridData;

namespace DALLEDEX.T4Grid;

/// <summary>
/// Raised when a group header row is clicked. The point and bounding rectangle say where the click
/// landed.
/// </summary>
public class GroupHeaderRowClickEventArgs : GroupRowEventArgsBase
{
    private bool mHandled = false;
    private System.Drawing.Point mPoint;
    private System.Drawing.Rectangle mBoundingRect;

    internal GroupHeaderRowClickEventArgs(
        DataManager mgr, 
        GridRow gridrow,
        int level,
        System.Drawing.Point pt, 
        System.Drawing.Rectangle boundrect)
        : base(mgr, gridrow, level)
    {
        mPoint = pt;
        mBoundingRect = boundrect;
    }

    /// <summary>
    /// Point at which the mouse click occurred.
    /// </summary>
    public Point Point => mPoint;

    /// <summary>
    /// Bounding Rectangle surrounding the group header column within the
    /// Group Header Row.
    /// </summary>
    public Rectangle BoundingRect => mBoundingRect;

    /// <summary>
    /// Set by a handler to report that it has dealt with the click.
    /// </summary>
    public bool Handled
    {
        get => mHandled;
        set => mHandled = value;
    }
}
