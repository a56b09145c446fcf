/*
 * Holds one grid row for event handlers. Only this assembly can construct it.
 */
namespace DALLEDEX.T4Grid
{
    public class AsyncCompletionEventArgs
    {
        public readonly GridRow Row;
        internal AsyncCompletionEventArgs(GridRow row)
        {
            Row = row;
        }
    }
}
