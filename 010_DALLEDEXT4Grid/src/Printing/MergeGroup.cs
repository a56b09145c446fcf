using System.Drawing;

using DALLEDEX.T4Grid.GridData;

namespace DALLEDEX.T4Grid.Printing
{
    #region MergeGroup
    /// <summary>
    /// Used for printing the grid's MergeGroup grouping mode
    /// </summary>
    internal class MergeGroup
    {
        /// <summary>
        /// CellRect is a struct field, so its Height can be grown in place through a reference to
        /// this object.
        /// </summary>
        public GroupId GroupId;
        public DataRow Row;
        public GridColumn Column;
        public string CellValue;
        public Style CellStyle;
        public Rectangle CellRect;
    }
    #endregion
}
