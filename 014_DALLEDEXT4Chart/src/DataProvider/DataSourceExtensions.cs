using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.DataProvider
{
    internal static class DataSourceExtensions
    {
        /// <summary>
        /// The points within the range, both ends included.
        /// </summary>
        public static System.Collections.IEnumerable GetPointsBetween(this IDataSource source, TimeRange range)
        {
            return source.GetPointsBetween(range, RangeType.Enclosed);
        }
    }
}
