/*
 * Sort order: None, Ascending or Descending.
 */
namespace DALLEDEX.T4Chart
{
    public enum SortDirection
    {
        None,
        Ascending,
        Descending
    }
}
