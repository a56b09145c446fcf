/*
 * Event argument types that the stacked grid hands to handlers so they can override a column's
 * best-fit width, replace the editor used for a cell, or look at the style used to draw a cell.
 * The best-fit args compute the default width lazily through a delegate supplied by the grid and
 * cache it. The editor args refuse any non-null editor the grid does not already contain. The
 * style args carry the row, column, style and the focus, selection and printing flags fixed at
 * construction.
 */
using System;
using DALLEDEX.T4Grid.UserEdit;

namespace DALLEDEX.T4Grid.StackedGrid
{
    /// <summary>
    /// Arg for CustomBestFitColumnWidth event
    /// </summary>
    public class StackedGridCustomBestFitColumnWidthEventArgs : EventArgs
    {
        private readonly StackedGridColumn mColumn;
        private int mBestWidth;
        private bool mHandled;
        /// <summary>
        /// Null until DefaultBestWidth is first read, then holds the computed value so the delegate
        /// runs at most once per args object.
        /// </summary>
        private int? mDefaultBestWidth;
        private Func<int> mComputeDefaultWidth;

        internal StackedGridCustomBestFitColumnWidthEventArgs(StackedGridColumn column, Func<int> computeDefaultWidth)
        {
            mColumn = column;
            mComputeDefaultWidth = computeDefaultWidth;
        }


        public StackedGridColumn Column { get => mColumn; }

        /// <summary>
        /// The width determiend by the default best fit mechanism.  Call this to get the default
        /// in case you want to build a width based a modification on it, like adding or subtracting some pixels.
        /// </summary>
        public int DefaultBestWidth
        {
            get
            {
                // Reading DefaultBestWidth twice calls the delegate only on the first read; the
                // second read returns the cached number.
                if (!mDefaultBestWidth.HasValue)
                {
                    mDefaultBestWidth = mComputeDefaultWidth();
                }
                return mDefaultBestWidth.Value;
            }
        }
        /// <summary>
        /// BestWidth starts at 0 and is not filled from DefaultBestWidth, so a handler that wants
        /// the default plus 10 pixels must read DefaultBestWidth and assign the sum here itself.
        /// </summary>
        public int BestWidth { get => mBestWidth; set => mBestWidth = value; }
        public bool Handled { get => mHandled; set => mHandled = value; }
    }



    /// <summary>
    /// Arg for the CustomCellEditor event.
    /// </summary>
    public class StackedGridCustomCellEditorEventArgs : EventArgs
    {
        internal StackedGridCustomCellEditorEventArgs(StackedGridView grid, StackedGridViewRow row, StackedGridColumn col, IGridEditor editor)
        {
            mGrid = grid;
            ViewRow = row;
            Column = col;
            mEditor = editor;
        }

        /// <summary>
        /// Kept only so the Editor setter can ask the grid whether an editor is registered.
        /// </summary>
        StackedGridView mGrid;

        IGridEditor mEditor;

        public StackedGridViewRow ViewRow { get; }
        public StackedGridColumn Column { get; }
        public IGridEditor Editor
        {
            get { return mEditor; }
            set
            {
                // A null value skips the check and is stored. A non-null editor the grid does not
                // contain throws ArgumentException and leaves the current editor unchanged.
                if (value != null && !mGrid.ContainsEditor(value))
                {
                    throw new ArgumentException("StackedGridCustomCellEditorEventArgs.Editor_set(): Editor must alreay be added to the grid's editor collection.", "Editor");
                }
                mEditor = value;
            }
        }
    }



    /// <summary>
    /// Arg for CustomCellStyle event.
    /// </summary>
    public class StackedGridCustomCellStyleEventArgs : EventArgs
    {
        internal StackedGridCustomCellStyleEventArgs(StackedGridViewRow gridrow, StackedGridColumn column, Style style, bool isfocused, bool isselected)
        {
            ViewRow = gridrow;
            Column = column;
            Style = style;
            IsFocused = isfocused;
            IsSelected = isselected;
        }

        /// <summary>
        /// Same as the five-argument constructor but also sets IsPrinting; the other constructor
        /// leaves IsPrinting false.
        /// </summary>
        internal StackedGridCustomCellStyleEventArgs(StackedGridViewRow gridrow, StackedGridColumn column, Style style, bool isfocused, bool isselected, bool printing)
        {
            ViewRow = gridrow;
            Column = column;
            Style = style;
            IsFocused = isfocused;
            IsSelected = isselected;
            IsPrinting = printing;
        }
        public StackedGridViewRow ViewRow { get; }
        public StackedGridColumn Column { get; }
        public Style Style { get; }
        public bool IsFocused { get; }
        public bool IsSelected { get; }
        public bool IsPrinting { get; }
    }
}
