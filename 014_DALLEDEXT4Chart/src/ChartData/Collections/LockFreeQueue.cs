using System.Collections;

namespace DALLEDEX.T4Chart.ChartData.Collections
{
    /// <summary>
    /// The chart's thread-safe queue (live updates queued by the data thread, taken all at once
    /// by the painting thread), served by the TraceListener's lock-free queue.
    /// </summary>
    internal sealed class LockFreeQueue
    {
        private readonly DALLEDEX.TraceListener.LockFreeQueue mQueue = new DALLEDEX.TraceListener.LockFreeQueue();

        public void Enqueue(object item)
        {
            mQueue.Enqueue(item);
        }

        public ICollection DequeueAll()
        {
            return mQueue.DequeueAll();
        }

        public void Clear()
        {
            mQueue.Clear();
        }
    }
}
