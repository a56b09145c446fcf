/*
 * Lets handlers decide whether a group row may collapse and whether its collapse glyph is drawn;
 * both start as true.
 */
using DALLEDEX.T4Grid.GridData;

namespace DALLEDEX.T4Grid;

public class GroupRowCollapsibleEventArgs : GroupRowEventArgsBase
{
    private bool mPrinting = false;
    private bool mCanCollapse = true;
    private bool mDrawCollapseGlyph = true;

    internal GroupRowCollapsibleEventArgs(DataManager mgr, GridRow gridrow, int level)
        : base(mgr, gridrow, level)
    {
    }

    /// <summary>
    /// Only this overload sets the printing flag; the three-argument constructor leaves IsPrinting
    /// false.
    /// </summary>
    internal GroupRowCollapsibleEventArgs(DataManager mgr, GridRow gridrow, int level, bool printing)
        : base(mgr, gridrow, level)
    {
        mPrinting = printing;
    }

    public bool CanCollapse
    {
        get => mCanCollapse;
        set => mCanCollapse = value;
    }

    public bool DrawCollapseGlyph
    {
        get => mDrawCollapseGlyph;
        set => mDrawCollapseGlyph = value;
    }

    public bool IsPrinting => mPrinting;
}
