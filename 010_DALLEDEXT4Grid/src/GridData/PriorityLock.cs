/*
 * Provides a reentrant mutual-exclusion lock that hands itself to waiting threads in order of
 * priority: the smallest priority value goes first, and waiters with equal priority go in arrival
 * order. Lock takes the lock at once when it is free and no hand-off is pending, or when the
 * calling thread already owns it. Otherwise it puts a per-call LockItem in the nested binary
 * min-heap and blocks on that item. Unlock lowers the owner's per-thread count and, when the count
 * reaches zero, dequeues the best waiter, marks a hand-off pending and pulses that item. Shared
 * state changes only under mQueueLock, and each Lock must be matched by an Unlock on the same
 * thread.
 */
using System;
using System.Threading;
using System.Collections;
using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("T4GService")]
[assembly: InternalsVisibleTo("QuickGrid")]

namespace DALLEDEX.T4Grid.GridData;

internal sealed class PriorityLock
{
    #region Inner Class Declarations
    /// <summary>
    /// Per-waiter signal object. Free is set and read only while holding the item's monitor, and
    /// the waiter checks Free before calling Wait, so a pulse sent before the waiter starts waiting
    /// is not lost.
    /// </summary>
    private sealed class LockItem
    {
        public bool Free;
    }

    /// <summary>
    /// Binary min-heap stored in an ArrayList: the element at index i has children at 2i+1 and 2i+2
    /// and its parent at (i-1)/2, and the smallest HeapItem sits at index 0.
    /// </summary>
    private sealed class PriorityQueue
    {
        #region Inner Class Declarations
        private sealed class HeapItem : IComparable
        {
            public HeapItem(object item, int priority, long ordinal)
            {
                mItem = item;
                mPriority = priority;
                mOrdinal = ordinal;
            }

            public object Item
            {
                get
                {
                    return mItem;
                }
            }

            public int Priority
            {
                get
                {
                    return mPriority;
                }
            }

            /// <summary>
            /// Orders by priority, smaller first, and breaks ties by insertion ordinal so that
            /// equal priorities leave in enqueue order; e.g. (priority 2, ordinal 7) precedes (2,
            /// 9), and both precede (3, 1).
            /// </summary>
            public int CompareTo(object obj)
            {
                var other = (HeapItem)obj;

                if (this.mPriority == other.mPriority)
                {
                    return mOrdinal.CompareTo(other.mOrdinal);
                }
                else
                {
                    return mPriority.CompareTo(other.mPriority);
                }
            }
            #region Data Members
            private object mItem;
            private int mPriority;
            private long mOrdinal;
            #endregion
        }
        #endregion

        public PriorityQueue()
        {
            mItems = new ArrayList();
        }

        public PriorityQueue(int capacity)
        {
            mItems = new ArrayList(capacity);
        }

        public void Enqueue(object item, int priority)
        {
            // The ordinal counter is reset only when the queue drains, so this limit counts the
            // enqueues made since the queue was last empty.
            if (mLastOrdinal == long.MaxValue)
            {
                throw new ApplicationException("PriorityQueue: Max heap size reached.");
            }

            mItems.Add(new HeapItem(item, priority, mLastOrdinal++));

            // Bubble up

            int n = mItems.Count - 1;
            // The new last element is moved toward the root while it is smaller than its parent;
            // e.g. an element added at index 4 is compared with index 1, then with index 0.
            int parent = (n - 1) / 2;
            while (n > 0)
            {
                var added = (HeapItem)mItems[n];
                var node = (HeapItem)mItems[parent];
                if (added.CompareTo(node) < 0)
                {
                    mItems[parent] = added;
                    mItems[n] = node;

                    n = parent;
                    parent = (n - 1) / 2;
                }
                else
                {
                    break;
                }
            }
        }

        /// <summary>
        /// Returns the stored item with the smallest key, or null when the queue is empty.
        /// </summary>
        public object Dequeue()
        {
            if (mItems.Count == 0)
            {
                return null;
            }

            var result = (HeapItem)mItems[0];

            if (mItems.Count == 1)
            {
                mItems.Clear();
            }
            else
            {
                // The last element is moved to the root and sunk by always swapping it with the
                // smaller child until it reaches a leaf; the sift-up that follows then lifts it
                // back to the place where heap order holds.
                mItems[0] = mItems[mItems.Count - 1];
                mItems.RemoveAt(mItems.Count - 1);

                // Bubble down

                int n = 0;
                int child = n * 2 + 1;
                while (child < mItems.Count)
                {
                    var node = (HeapItem)mItems[n];

                    // The right child is taken when it compares smaller than the left, so the
                    // smaller child is the one promoted.
                    if ((child + 1 < mItems.Count) && (((HeapItem)mItems[child]).CompareTo(mItems[child + 1]) > 0))
                    {
                        child++;
                    }

                    mItems[n] = mItems[child];
                    mItems[child] = node;
                    n = child;
                    child = n * 2 + 1;
                }

                // Bubble up

                int parent = (n - 1) / 2;
                while (n > 0)
                {
                    var node = (HeapItem)mItems[n];
                    var parentNode = ((HeapItem)mItems[parent]);

                    if (node.CompareTo(parentNode) < 0)
                    {
                        mItems[parent] = node;
                        mItems[n] = parentNode;
                        n = parent;
                        parent = (n - 1) / 2;
                    }
                    else
                    {
                        break;
                    }
                }
            }

            // Ordinals restart once the queue is empty; ordering is unaffected because no older
            // items remain to compare against.
            if (mItems.Count == 0)
            {
                mLastOrdinal = 0;
            }

            return result.Item;
        }

        public void Clear()
        {
            mItems.Clear();
            mLastOrdinal = 0;
        }

        public int Count
        {
            get
            {
                return mItems.Count;
            }
        }

        public object Peek()
        {
            if (mItems.Count > 0)
            {
                return ((HeapItem)mItems[0]).Item;
            }
            else
            {
                return null;
            }
        }

        #region Private Data Declarations
        private ArrayList mItems;
        private long mLastOrdinal;
        #endregion
    }

    /// <summary>
    /// Value of mCurrentThreadID while no thread owns the lock.
    /// </summary>
    private const int InvalidThreadID = -1;
    #endregion

    public PriorityLock()
    {
    }

    /// <summary>
    /// Smaller priority values are served first among waiters. A reentrant call by the owning
    /// thread returns at once and only raises that thread's lock count.
    /// </summary>
    public void Lock(int priority)
    {
        var lockItem = new LockItem();
        bool doWait = false;

        lock (mQueueLock)
        {
            // A free lock is not taken here while mThreadScheduled is set, because it has already
            // been handed to a dequeued waiter that has not yet woken. The owner check lets the
            // owning thread re-enter.
            if (!mThreadScheduled && mLockFree ||
                 mCurrentThreadID == Thread.CurrentThread.GetHashCode())
            {
                AcquireLock();
            }
            else
            {
                doWait = true;
                mQueue.Enqueue(lockItem, priority);   //<note> user has no chance to clear the queue on exceptions
            }
        }

        if (doWait)
        {
            // The waiter sleeps on its own item's monitor, outside mQueueLock, so that Unlock can
            // run. The loop keeps it waiting until Free is set.
            lock (lockItem)
            {
                while (!lockItem.Free)
                {
                    Monitor.Wait(lockItem);
                }

                lock (mQueueLock)
                {
                    // Clearing the pending hand-off lets later callers take a free lock directly
                    // again.
                    mThreadScheduled = false;
                    AcquireLock();
                }
            }
        }
    }

    /// <summary>
    /// Must be called on the owning thread once for each Lock call. Only the call that brings the
    /// count to zero frees the lock and wakes a waiter.
    /// </summary>
    public void Unlock()
    {
        LockItem lockItem = null;

        lock (mQueueLock)
        {
            if (mCurrentThreadID != Thread.CurrentThread.GetHashCode())
            {
                throw new InvalidOperationException("PriorityLock.Unlock() called by thread not owning lock.");
            }

            ReleaseLock();

            // Only one waiter is woken per release, and mThreadScheduled keeps newcomers queued
            // until that waiter claims the lock.
            if (mLockFree && mQueue.Count > 0)
            {
                lockItem = mQueue.Dequeue() as LockItem;
                mThreadScheduled = true;
            }
        }

        // The pulse is sent after mQueueLock is released, since the woken waiter must take
        // mQueueLock itself.
        if (lockItem != null)
        {
            lock (lockItem)
            {
                lockItem.Free = true;
                Monitor.Pulse(lockItem);
            }
        }
    }

    #region Private Method Declarations
    /// <summary>
    /// Called only while mQueueLock is held.
    /// </summary>
    private void AcquireLock()
    {
        mCurrentThreadID = Thread.CurrentThread.GetHashCode();
        IncrementThreadLockCount();
        mLockFree = false;
    }

    private void ReleaseLock()
    {
        if (DecrementThreadLockCount() == 0)
        {
            mCurrentThreadID = InvalidThreadID;
            mLockFree = true;
        }
    }

    /// <summary>
    /// Nesting counts are kept per thread, keyed by the thread's hash code; e.g. two nested Lock
    /// calls leave a count of 2, and two Unlock calls are then needed to free the lock.
    /// </summary>
    private void IncrementThreadLockCount()
    {
        int hash = Thread.CurrentThread.GetHashCode();
        if (mThreadLockCount.Contains(hash))
        {
            int count = (int) mThreadLockCount[hash] + 1;
            mThreadLockCount[hash] = count;
        }
        else
        {
            mThreadLockCount.Add(hash, 1);
        }
    }

    /// <summary>
    /// Returns the count left after decrementing, removes the entry when it reaches zero, and
    /// throws when the thread has no entry.
    /// </summary>
    private int DecrementThreadLockCount()
    {
        int hashCode = Thread.CurrentThread.GetHashCode();
        int count = 0;

        if (mThreadLockCount.Contains(hashCode))
        {
            count = (int) mThreadLockCount[hashCode] - 1;
            if (count == 0)
            {
                mThreadLockCount.Remove(hashCode);
            }
            else
            {
                mThreadLockCount[hashCode] = count;
            }
        }
        else
        {
            throw new InvalidOperationException("PriorityLock.Unlock() called without a corresponding call to PriorityLock.Lock().");
        }

        return count;
    }
    #endregion

    #region Private Data Declarations
    /// <summary>
    /// True from the Unlock that dequeues a waiter until that waiter acquires the lock.
    /// </summary>
    private bool mThreadScheduled;
    private Hashtable mThreadLockCount = new Hashtable();
    private PriorityQueue mQueue = new PriorityQueue();
    private object mQueueLock = new object();
    private bool mLockFree = true;
    private int mCurrentThreadID = InvalidThreadID;
    #endregion
}
