/*
 * Choices for how far back data is loaded, each with display text. Calendar variants of Months and
 * Years sit beside the plain ones.
 */
using System.ComponentModel;

namespace DALLEDEX.T4Chart
{
    enum DataLoadInterval
    {
        #region Values

        [Description("On Demand")] OnDemand,

        [Description("Bars")] Bars,

        [Description("Days")] Days,

        [Description("Weeks")] Weeks,

        [Description("Months")] Months,

        [Description("Calendar Months")] CalendarMonths,

        [Description("Years")] Years,

        [Description("Calendar Years")] CalendarYears,
        [Description("All Available")] AllAvailable

        #endregion
    }
}
