namespace DALLEDEX.T4Chart.ComparativeChart {
    using System.ComponentModel;

    /// <summary>
    /// Identifies the primary graphical layout used by the <see cref="ComparativeChart"/>
    /// </summary>
    public enum ComparisonType {
        /// <summary>
        /// Numeric values are explicit, so renumbering them changes any value that has already been
        /// stored.
        /// </summary>
        [Description("Current Values")]
        Current = 0,
        [Description("Historical Lines")]
        HistLine = 1,
        [Description("Historical Bars")]
        HistBars = 2,
        [Description("Historical Area Lines")]
        HistAreaLine = 3
    }
}
