using System;

namespace DALLEDEX.T4Chart.ComparativeChart {
    /// <summary>
    /// Provides data for the HighlightChanged event.
    /// </summary>
    public class HighlightEventArgs : EventArgs {
        public readonly string HighlightText;

        /// <summary>
        /// Internal so that only this assembly raises the event with its text.
        /// </summary>
        internal HighlightEventArgs(string text) {
            HighlightText = text;
        }
    }
}
