using System.ComponentModel;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.Studies;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Represents the interval for a data series.
    /// </summary>
    public enum ChartInterval
    {
        /// <summary>
        /// Intervals marked Standard need that role, Year marked NotAllowed is refused to every
        /// role, and unmarked ones are open to all.
        /// </summary>
        [RequiresRole(UserRole.Standard)]
        [Description("Tick")]
        Tick,

        /// <summary>A tick range does not distinguish bids or offers (as opposed to <see cref="Tick"/>, which does).</summary>
        [RequiresRole(UserRole.Standard)]
        [Description("Tick Range")]
        TickRange,

        [RequiresRole(UserRole.Standard)]
        [Description("Volume Traded")]
        Volume,

        /// <summary>
        /// These descriptions start with '.', unlike the other values.
        /// </summary>
        [RequiresRole(UserRole.Standard)]
        [Description(".Renko")]
        Renko,

        [RequiresRole(UserRole.Standard)]
        [Description(".Point and Figure")]
        PointAndFigure,

        [RequiresRole(UserRole.Standard)]
        Second,
        Minute,
        Hour,
        Day,
        Week,
        Month,

        [RequiresRole(UserRole.NotAllowed)]
        Year
    }
}
