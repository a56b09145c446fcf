/*
 * Named time ranges: fixed spans plus Max, DateRange and Dynamic.
 */
namespace DALLEDEX.T4Chart
{
    public enum DataRange
    {
        #region Values

        Day,

        Month,

        Week,

        YearToDate,

        TradingWeek,

        Max,

        DateRange,

        Dynamic

        #endregion
    }
}
