using System;

namespace DALLEDEX.T4Grid.Scroll
{
    /// <summary>
    /// Event arguments carrying the scrollbar style to use.
    /// </summary>
    public class CustomScrollbarStyleEventArgs : System.EventArgs
    {
        /// <summary>
        /// Internal, so only this library creates it; Style cannot be reassigned.
        /// </summary>
        internal CustomScrollbarStyleEventArgs (ScrollbarStyle style)
        {
            Style = style;
        }

        public ScrollbarStyle Style { get; }
    }
} 
