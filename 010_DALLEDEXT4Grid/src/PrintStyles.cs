/*
 * Holds four print styles: grid, row, column header and group header. One constructor builds fixed
 * defaults and another clones the grid's default styles. Clone copies each style, so a copy can be
 * edited without changing its source.
 */
using System;
using System.Drawing;

namespace DALLEDEX.T4Grid;

public class PrintStyles : System.ICloneable
{
    private Style mGridStyle;
    private Style mRowStyle;
    private Style mColumnHeaderStyle;
    private Style mGroupHeaderStyle;

    /// <summary>
    /// The grid style gets margins of 2, a transparent back color, black text, GeneralMiddle
    /// alignment and no word wrap; the row style keeps Style's own defaults; both header styles get
    /// a ControlLight background.
    /// </summary>
    internal PrintStyles()
    {
        mGridStyle = new Style("Grid");
        mGridStyle.AllMargins = 2;
        mGridStyle.BackColor = System.Drawing.Color.Transparent;
        mGridStyle.ForeColor = System.Drawing.Color.Black;
        mGridStyle.TextAlignment = TextAlignment.GeneralMiddle;
        mGridStyle.WordWrap = false;

        mRowStyle = new Style("Row");

        mColumnHeaderStyle = new Style("ColumnHeader");
        mColumnHeaderStyle.BackColor = System.Drawing.SystemColors.ControlLight;

        mGroupHeaderStyle = new Style("GroupRow");
        mGroupHeaderStyle.BackColor = System.Drawing.SystemColors.ControlLight;
    }

    internal PrintStyles(T4Grid grid)
    {
        // Cloning keeps later edits to the print styles from reaching the grid's own default
        // styles.
        mGridStyle = (Style)grid.DefaultGridStyles.Grid.Clone();
        mRowStyle = (Style)grid.DefaultGridStyles.Row.Clone();
        mColumnHeaderStyle = (Style)grid.DefaultGridStyles.ColumnHeader.Clone();
        mGroupHeaderStyle = (Style)grid.DefaultGridStyles.GroupHeader.Clone();
    }

    #region ICloneable Members

    public object Clone()
    {
        // The parameterless constructor builds default styles, and all four are then replaced by
        // clones of this instance's styles.
        PrintStyles ps = new PrintStyles();

        ps.mGridStyle = (Style)mGridStyle.Clone();
        ps.mRowStyle = (Style)mRowStyle.Clone();
        ps.mColumnHeaderStyle = (Style)mColumnHeaderStyle.Clone();
        ps.mGroupHeaderStyle = (Style)mGroupHeaderStyle.Clone();

        return ps;
    }

    #endregion

    public Style Grid => mGridStyle;
    public Style Row => mRowStyle;
    public Style ColumnHeader => mColumnHeaderStyle;
    public Style GroupHeader => mGroupHeaderStyle;
}
