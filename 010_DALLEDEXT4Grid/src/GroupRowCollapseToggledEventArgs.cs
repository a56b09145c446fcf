/*
 * Carries the row and level of a group whose collapse state toggled, adding nothing to the shared
 * base arguments.
 */
using DALLEDEX.T4Grid.GridData;

namespace DALLEDEX.T4Grid;

public class GroupRowCollapseToggledEventArgs : GroupRowEventArgsBase
{
    internal GroupRowCollapseToggledEventArgs(
        DataManager mgr, 
        GridRow gridrow,
        int level)
        : base(mgr, gridrow, level)
    {
    }
}
