/*
 * Event data giving a handler a level and its Style, plus whether the pass is for printing.
 */
using System;

namespace DALLEDEX.T4Grid.StackedGrid
{
    public class StackedGridCustomEmptyRowStyleEventArgs : EventArgs
    {
        /// <summary>
        /// This constructor leaves IsPrinting false.
        /// </summary>
        internal StackedGridCustomEmptyRowStyleEventArgs(
            int level,
            Style style)
        {
            Level = level;
            Style = style;
        }

        internal StackedGridCustomEmptyRowStyleEventArgs(
            int level,
            Style style,
            bool printing)
        {
            Level = level;
            Style = style;
            IsPrinting = printing;
        }

        public int Level
        {
            get;
            private set;
        }

        /// <summary>
        /// The handler cannot swap in another Style; the setter is private.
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
