namespace DALLEDEX.T4Chart.ChartData.Collections
{
    /// <summary>
    /// One link in a singly linked queue, holding the queued item and the next node.
    /// </summary>
    internal sealed class QueueNode
    {
        /// <summary>
        /// Next array item.
        /// </summary>
        public object Next;

        /// <summary>
        /// Queued item.
        /// </summary>
        public object Item;

        /// <summary>
        /// Constructor.
        /// </summary>
        public QueueNode()
        {
        }
    }
}
