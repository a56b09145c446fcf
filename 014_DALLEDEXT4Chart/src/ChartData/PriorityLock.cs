using System;
using System.Collections;
using System.Threading;

namespace DALLEDEX.T4Chart.ChartData
{
    /// <summary>
    /// Provides a locking primatiive that processes requests for locks in priority order.
    /// </summary>
    internal sealed class PriorityLock
    {
        #region Constants
        /// <summary>
        /// Thread-id value meaning no thread owns the lock.
        /// </summary>
        private const int InvalidThreadID = -1;
        #endregion

        #region Fields
        /// <summary>
        /// Used to track recursion so the thread that owns the lock can call Lock/Unlock recursively without deadlocking.
        /// </summary>
        private Hashtable mThreadLockCount = new Hashtable(); // <int,int>

        /// <summary>
        /// Provides queing of lock requests.
        /// </summary>
        private PriorityQueue mQueue = new PriorityQueue();

        /// <summary>
        /// Synchronizes access to the queue.
        /// </summary>
        private object mQueueLock = new object();

        /// <summary>
        /// True if a thread has been scheduled for execution and is in the process of locking (i.e.,
        /// not yet owning the lock, but no other lock requests should be handled until it does acquire).
        /// </summary>
        private bool mThreadScheduled = false;

        /// <summary>
        /// True if the lock is not in use.
        /// </summary>
        private bool mLockFree = true;

        /// <summary>
        /// ID of the thread that holds the lock.
        /// </summary>
        private int mCurrentThreadID = InvalidThreadID;
        #endregion

        public PriorityLock()
        {
        }

        /// <summary>
        /// Acquires a lock.
        /// </summary>
        /// <param name="priority">0 = highest priority</param>
        public void Lock(int priority)
        {
            // Each waiter gets its own monitor object, so Unlock can wake exactly the one it
            // dequeued.
            object monitor = new object();
            bool needToWait = false;

            lock (mQueueLock)
            {
                // Takes the lock at once only if it is free and no woken waiter is on its way to
                // it. The owning thread re-enters at any time. Otherwise, a newcomer could jump
                // ahead of the thread just picked from the queue.
                if (!mThreadScheduled && mLockFree || mCurrentThreadID == Thread.CurrentThread.GetHashCode())
                {
                    // Threads are identified by GetHashCode of Thread.CurrentThread, here and in
                    // every other check.
                    AcquireLock();
                }
                else
                {
                    needToWait = true;
                    // Enqueued while mQueueLock is held, so Unlock cannot pick this waiter before
                    // it is in the queue.
                    mQueue.Enqueue(monitor, priority);
                    Monitor.Enter(monitor);
                }
            }
            if (needToWait)
            {
                // The waiter took its monitor before it released mQueueLock, and holds it until
                // it waits. The pulse in Unlock is sent under the same monitor, so it cannot fire
                // before this thread waits, and is not lost.
                try
                {
                    Monitor.Wait(monitor);

                    lock (mQueueLock)
                    {
                        // Clears the scheduled flag under the queue lock, so new callers are held
                        // back until this thread owns the lock.
                        mThreadScheduled = false;	// Done with scheduling.
                        AcquireLock();
                    }
                }
                finally
                {
                    Monitor.Exit(monitor);
                }
            }
        }

        /// <summary>
        /// Releases a lock.
        /// </summary>
        /// <exception cref="InvalidOperationException">Thrown when the current thread doesn't own the lock.</exception>
        public void Unlock()
        {
            object monitor = null;

            lock (mQueueLock)
            {
                // Only the owning thread may release. Others get InvalidOperationException, and
                // the state is left unchanged.
                if (mCurrentThreadID != Thread.CurrentThread.GetHashCode())
                    throw new InvalidOperationException("PriorityLock.Unlock() called by thread not owning lock.");

                ReleaseLock();

                // A waiter is handed the lock only after the last recursive Unlock has made it
                // free.
                if (mLockFree && mQueue.Count > 0)
                {
                    monitor = mQueue.Dequeue();
                    // Marks the lock as handed over, so Lock calls made before the woken thread
                    // runs will queue rather than take it.
                    mThreadScheduled = true;
                }
            }
            if (monitor != null)
            {
                // The pulse is sent outside mQueueLock. The woken thread needs that lock to finish
                // acquiring, and sending inside it would stall the waiter.
                lock (monitor)
                {
                    Monitor.Pulse(monitor);
                }
            }
        }

        /// <summary>
        /// Acquires the lock so other clients cannot access it.
        /// </summary>
        private void AcquireLock()
        {
            // Records the owner before counting, so a recursive Lock by the same thread matches
            // the owner check.
            mCurrentThreadID = Thread.CurrentThread.GetHashCode();
            IncrementThreadLockCount();
            mLockFree = false;
        }

        /// <summary>
        /// Releases the lock.
        /// </summary>
        private void ReleaseLock()
        {
            int currCount = DecrementThreadLockCount();

            // The lock becomes free only when the recursion count drops to zero.
            if (currCount == 0)
            {
                mCurrentThreadID = InvalidThreadID;
                mLockFree = true;
            }
        }

        /// <summary>
        /// Increments the recurrent lock count.
        /// </summary>
        private void IncrementThreadLockCount()
        {
            int threadID = Thread.CurrentThread.GetHashCode();
            if (mThreadLockCount.Contains(threadID))
            {
                int lockCount = (int)mThreadLockCount[threadID];
                ++lockCount;
                mThreadLockCount[threadID] = lockCount;
            }
            else
            {
                // First acquisition by this thread starts its count at 1.
                mThreadLockCount.Add(threadID, 1);
            }
        }

        /// <summary>
        /// Decrements the recursive lock count.
        /// </summary>
        /// <exception cref="InvalidOperationException">Thrown when the thread that doesn't own the lock tries to
        /// decrement the recurrent lock count.</exception>
        /// <returns></returns>
        private int DecrementThreadLockCount()
        {
            int threadID = Thread.CurrentThread.GetHashCode();
            int lockCount = 0;

            if (mThreadLockCount.Contains(threadID))
            {
                lockCount = (int)mThreadLockCount[threadID];
                --lockCount;
                if (lockCount == 0)
                {
                    // The entry is removed at zero, so the table holds only threads that currently
                    // own the lock.
                    mThreadLockCount.Remove(threadID);
                }
                else
                {
                    mThreadLockCount[threadID] = lockCount;
                }
            }
            else
                throw new InvalidOperationException("PriorityLock.Unlock() called without a corresponding call to " +
                    "PriorityLock.Lock().");

            return lockCount;
        }

        /// <summary>
        /// Implements a priority queue as a binary heap.
        /// </summary>
        /// <remarks>
        /// Minor adjustments were needed to handle comparisons between null and non-null objects.
        /// </remarks>
        private sealed class PriorityQueue
        {
            /// <summary>
            /// Binary heap stored in an array. The children of index i are at 2i+1 and 2i+2, and
            /// the parent is at (i-1)/2.
            /// </summary>
            private ArrayList mItems;	// Heap.
            /// <summary>
            /// Ties in priority go first-in first-out by this increasing ordinal. It resets to 0
            /// whenever the heap empties.
            /// </summary>
            private long mLastOrdinal = 0;	// Keeps track of order of Enqueue operations (for First In First Out behaviour).

            public PriorityQueue()
            {
                mItems = new ArrayList();
            }

            public PriorityQueue(int capacity)
            {
                mItems = new ArrayList(capacity);
            }

            /// <summary>
            /// Cannot insert null objects.
            /// </summary>
            /// <param name="item">Data.</param>
            /// <param name="priority">Smaller is higher priority.</param>
            public void Enqueue(object item, int priority)
            {
                // Guards against ordinal overflow, which would break the first-in first-out order
                // between equal priorities.
                if (mLastOrdinal == Int64.MaxValue)
                    throw new ApplicationException("PriorityQueue: Max heap size reached.");

                mItems.Add(new HeapItem(item, priority, mLastOrdinal++));

                int nodeIndex = mItems.Count - 1;
                int parentIndex = (nodeIndex - 1) / 2;

                // Sifts the new item up while it ranks ahead of its parent. Example: adding
                // priority 0 to a heap whose root has priority 2 makes it the new root.
                while (nodeIndex > 0)
                {
                    HeapItem node = (HeapItem)mItems[nodeIndex];
                    HeapItem parent = (HeapItem)mItems[parentIndex];

                    int comparison = node.CompareTo(parent);

                    if (comparison < 0)
                    {
                        // Node is ahead of parent, so swap elements in heap.
                        mItems[parentIndex] = node;
                        mItems[nodeIndex] = parent;

                        nodeIndex = parentIndex;
                        parentIndex = (nodeIndex - 1) / 2;
                    }
                    else
                        break;
                }
            }

            /// <summary>
            /// Get next item for processing.
            /// </summary>
            /// <returns>Item with highest priority. Returns null when queue is empty.</returns>
            public object Dequeue()
            {
                if (mItems.Count == 0)
                    return null;

                HeapItem front = (HeapItem)mItems[0];	// Node being removed.

                if (mItems.Count == 1)
                    mItems.Clear();
                else
                {
                    // Moves the last item to the root, then repairs the heap below.
                    mItems[0] = mItems[mItems.Count - 1];
                    mItems.RemoveAt(mItems.Count - 1);	// Removes last element which has been copied to first in prior.
                                                        // statement.

                    int nodeIndex = 0;	// Index of element we're comparing to child nodes.
                    int childIndex = (nodeIndex * 2) + 1;	// Left child.

                    // Pushes the moved item all the way to a leaf along the path of better
                    // children, without comparing it to them. The loop below then sifts it back up
                    // to its place.
                    while (childIndex < mItems.Count)
                    {
                        HeapItem parent = (HeapItem)mItems[nodeIndex];

                        // The following 'if' decides which child has higher priority (if applicable).
                        if ((childIndex + 1) < mItems.Count)	// Check if there is a right child first.
                            if (((HeapItem)mItems[childIndex]).CompareTo((HeapItem)mItems[childIndex + 1]) > 0)
                                childIndex = childIndex + 1;	// Compare child nodes and pick highest priority.

                        // Sift-up start.
                        mItems[nodeIndex] = mItems[childIndex];
                        mItems[childIndex] = parent;
                        // Sift-up end.

                        nodeIndex = childIndex;
                        childIndex = (nodeIndex * 2) + 1;	// Left-child.
                    }

                    // Sift-down start.
                    int parentIndex = (nodeIndex - 1) / 2;
                    // Moves the item that was pushed down back up until its parent ranks ahead of
                    // it.
                    while (nodeIndex > 0)
                    {
                        HeapItem node = (HeapItem)mItems[nodeIndex];
                        HeapItem parent = (HeapItem)mItems[parentIndex];

                        int comparison = node.CompareTo(parent);

                        if (comparison < 0)
                        {
                            // Node is ahead of parent, so swap elements in heap.
                            mItems[parentIndex] = node;
                            mItems[nodeIndex] = parent;

                            nodeIndex = parentIndex;
                            parentIndex = (nodeIndex - 1) / 2;
                        }
                        else
                            break;
                    }
                    // Sift-down end.
                }

                // An empty heap restarts the ordinals at 0.
                if (mItems.Count == 0)
                {
                    mLastOrdinal = 0;
                }

                return front.Item;
            }

            public void Clear()
            {
                mItems.Clear();
                mLastOrdinal = 0;
            }

            public int Count
            {
                get { return mItems.Count; }
            }

            /// <summary>
            /// Returns null when empty, like Dequeue.
            /// </summary>
            public object Peek()
            {
                if (mItems.Count > 0)
                    return ((HeapItem)mItems[0]).Item;
                else
                    return null;
            }

            /// <summary>
            /// Binary tree node.
            /// </summary>
            private sealed class HeapItem : IComparable
            {
                #region Data
                private object mItem;
                private int mPriority;
                private long mOrdinal;
                #endregion

                public HeapItem(object item, int priority, long ordinal)
                {
                    mItem = item;
                    mPriority = priority;
                    mOrdinal = ordinal;
                }

                public object Item
                {
                    get { return mItem; }
                }

                public int Priority
                {
                    get { return mPriority; }
                }

                /// <summary>
                /// Lower priority value comes first. Equal priorities fall back to the earlier
                /// ordinal. Throws if the other object is not a HeapItem.
                /// </summary>
                public int CompareTo(object obj)
                {
                    HeapItem otherItem = (HeapItem)obj;

                    if (mPriority == otherItem.mPriority)
                    {
                        return mOrdinal.CompareTo(otherItem.mOrdinal);
                    }
                    else
                    {
                        return mPriority.CompareTo(otherItem.mPriority);
                    }
                }
            }
        }
    }
}
