/*
 * Read-only view of an internal Column, so controllers can see its ID, type, caption, width,
 * visibility and back color without getting the Column itself.
 */
using System.Drawing;
using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Controls.MarketLadder
{
    public class LadderColumn
    {
        readonly Column mColumn;

        /// <summary>
        /// Keeps a reference, and every property reads the Column live, so later changes to it show
        /// through.
        /// </summary>
        internal LadderColumn(Column col) { mColumn = col; }

        public string ID => mColumn.ID;

        public ColumnType ColumnType => mColumn.ColumnType;

        public bool IsCustom => mColumn.IsCustom;

        public string Caption => mColumn.Caption;

        public int Width => mColumn.Width;

        public bool Visible => mColumn.Visible;

        public Color BackColor => mColumn.BackColor;
    }
}
