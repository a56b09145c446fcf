/*
 * Event data giving a handler a view row and its Style, plus whether the pass is for printing.
 */
using System;

namespace DALLEDEX.T4Grid.StackedGrid
{
    public class StackedGridCustomRowStyleEventArgs : EventArgs
    {
        /// <summary>
        /// This constructor leaves IsPrinting false.
        /// </summary>
        internal StackedGridCustomRowStyleEventArgs(
            StackedGridViewRow gridrow,
            Style style)
        {
            ViewRow = gridrow;
            Style = style;
        }

        internal StackedGridCustomRowStyleEventArgs(
            StackedGridViewRow gridrow,
            Style style,
            bool printing)
        {
            ViewRow = gridrow;
            Style = style;
            IsPrinting = printing;
        }

        public StackedGridViewRow ViewRow
        {
            get;
            private set;
        }

        /// <summary>
        /// The setter is private, so the handler works on the Style object it is given and cannot
        /// replace it.
        /// </summary>
        public Style Style
        {
            get;
            private set;
        }

        public bool IsPrinting
        {
            get;
            private set;
        }
    }
}
