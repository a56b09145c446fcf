using System;

namespace DALLEDEX.T4Controls.MarketLadder
{
    /// <summary>
    /// This enum is used to signal the need to refresh the DOM display
    /// </summary>
    [Flags]
    public enum DisplayChange
    {
        /// <summary>
        /// No change requested
        /// </summary>
        None = 0x0000,
        /// <summary>
        /// Column header needs to be updated
        /// </summary>
        ColumnHeader = 0x0001,
        /// <summary>
        /// DOM prices have changed
        /// </summary>
        Depth = 0x0002,
        /// <summary>
        /// A custom column's values have changed
        /// </summary>
        CustomColumn = 0x0004,
        /// <summary>
        /// Total update
        /// </summary>
        All = -1
    }
}
