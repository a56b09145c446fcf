using DALLEDEX.T4Grid.GridData;
using System;

namespace DALLEDEX.T4Grid.StackedGrid
{
    /// <summary>
    /// A single column in a StackedGrid. Contains no data, just the specifications for painting.
    /// </summary>
    public class StackedGridColumn
    {


        /// <summary>
        /// Created on first read of Style so columns that never customize cells carry no style
        /// object.
        /// </summary>
        Style mStyle = null;


        /// <summary>
        /// The name of this column. Use this to reference it from code.
        /// </summary>
        public string Caption { get; set; } = string.Empty;
        /// <summary>
        /// Set to false if the user is to be blocked from editing this column
        /// </summary>
        public bool Editable { get; set; } = true;
        /// <summary>
        /// If this is true then a user can sort that data. Otherwise they can't.
        /// </summary>
        public bool UserSortable { get; set; } = true;
        /// <summary>
        /// Index in DataSourceRow's DataFields array.
        /// </summary>
        public int DataIndex { get; } = -1;
        public string FormatString { get; set; } = string.Empty;
        public string Name { get; } = string.Empty;
        public int PreferredWidth { get; set; } = -1;
        public string ValueTemplate { get; set; } = string.Empty;
        public bool Visible { get; set; } = true;

        /// <summary>
        /// Set the Column Name and Caption, mapped DataIndex into the DataFields of a DataSourceRow, the visibility of the column, and its preferred Width
        /// </summary>
        /// <param name="name">Esoteric unique internal name of the column</param>
        /// <param name="caption">The caption that a user will see in a  column header</param>
        /// <param name="dataIndex">The column's index in the row's data fields</param>
        public StackedGridColumn(string name, string caption, int dataIndex)
        {
            Name = name;
            Caption = caption;
            DataIndex = dataIndex;
            HeaderStyle = new Style("");
        }


        /// <summary>
        /// Set the Column Name and Caption, mapped DataIndex into the DataFields of a DataSourceRow, the visibility of the column, and its preferred Width
        /// </summary>
        /// <param name="name">Esoteric unique internal name of the column</param>
        /// <param name="caption">The caption that a user will see in a  column header</param>
        /// <param name="dataIndex">The column's index in the row's data fields</param>
        /// <param name="formattype">How the column is to be formatted. Hyperlink? Date? etc.</param>
        /// <param name="formatstring">String based format directives</param>
        /// <param name="visible">Default to shown or hidden</param>
        /// <param name="width">Default width</param>
        public StackedGridColumn(string name, string caption, int dataIndex, FormatType formattype, string formatstring, bool visible, int width)
        {
            Name = name;
            DataIndex = dataIndex;
            Caption = caption;
            FormatType = formattype;
            FormatString = formatstring;
            Visible = visible;
            // Only this constructor applies the minimum width; the other one keeps the default of
            // 150.
            mWidth = Math.Max(mMinWidth, width);
            HeaderStyle = new Style("");
        }



        /// <summary>
        /// For storing arbitrary data about the column.
        /// </summary>
        public object Tag { get; set; }




        /// <summary>
        /// The visible index in relation to all other visible columns
        /// </summary>
        public int DisplayIndex { get; set; } = 0;


        /// <summary>
        /// What data-type is this column? Text, Boolean (Checkbox), Hyperlink (TBD)
        /// </summary>
        public FormatType FormatType { get; set; }



        /// <summary>
        /// The Style object that dictates the apperance of the column header.
        /// </summary>
        public Style HeaderStyle { get; }




        /// <summary>
        /// What, if any, direction (None, Ascending, Descending) this Column is sorting the rows by
        /// </summary>
        public SortDirection SortDirection { get; set; } = SortDirection.None;




        /// <summary>
        /// When sorting by several Columns. This is the sort-index of this one.
        /// </summary>
        public int SortIndex { get; set; } = 0;


        /// <summary>
        /// The style object that dictates the apperance of cells in this column.
        /// </summary>
        public Style Style
        {
            get
            {
                if (mStyle == null)
                {
                    mStyle = new Style("");
                }
                return mStyle;
            }
        }



        /// <summary>
        /// How wide (in pixels) this column is to be.
        /// </summary>
        public int Width
        {
            get { return mWidth; }
            set
            {
                // The public setter enforces only the minimum; only layout also caps the width at
                // MaxWidth.
                mWidth = Math.Max(mMinWidth, value);
            }
        }
        /// <summary>
        /// Layout width is clamped to [MinWidth, MaxWidth]; if MinWidth exceeds MaxWidth the
        /// maximum wins.
        /// </summary>
        internal void SetLayoutWidth(int width)
        {
            width = Math.Max(mMinWidth, width);
            width = Math.Min(mMaxWidth, width);
            mWidth = width;
        }

        int mWidth = 150;

        int mMinWidth = 3;
        /// <summary>
        /// What the minimum width (in pixels) is to be.
        /// </summary>
        public int MinWidth
        {
            get
            {
                return mMinWidth;
            }
            set
            {
                // Raising the minimum grows the current width to match.
                mMinWidth = value;
                if (mWidth < mMinWidth)
                {
                    Width = mMinWidth;
                }
            }
        }


        int mMaxWidth = 1000;
        /// <summary>
        /// What the maximum width (in pixels) is to be.
        /// </summary>
        public int MaxWidth
        {
            get
            {
                return mMaxWidth;
            }
            set
            {
                // Lowering the maximum shrinks the current width, but that still goes through the
                // setter, so the minimum wins if larger.
                mMaxWidth = value;
                if (mWidth > mMaxWidth)
                {
                    Width = mMaxWidth;
                }
            }
        }


        /// <summary>
        /// If this has a non zero value, for each unit in stretch, the column gets an ADDITIONAL 'share' of the unused space.
        /// </summary>
        public float Stretch { get; set; }

        /// <summary>
        /// Make visible or hide this column.
        /// </summary>
        /// <param name="visible"></param>
        public void SetVisible(bool visible)
        {
            // Sets only the flag; display indexes are renumbered only when visibility changes
            // through the collection.
            Visible = visible;
        }

        /// <summary>
        /// Diagnostic
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            return Caption;
        }

    }
}
