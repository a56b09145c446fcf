/*
 * Moves items enqueued from any thread onto one dedicated foreground worker, in batches. Enqueue
 * and EnqueueRange push onto a LockFreeQueue and signal an AutoResetEvent. The worker then wakes,
 * drains everything queued and passes the batch to the callback. Nothing is processed until Start
 * is called. Dispose sets the quit flag, discards pending items, wakes the worker and waits for it
 * to exit.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using DALLEDEX.T4Grid.GridData;

public class EventQueueThread<T> : IDisposable
{
    public delegate void OnQueue(IEnumerable<T> items);

    readonly LockFreeQueue<T> mQueue = new LockFreeQueue<T>();
    private readonly OnQueue mCallback;
    private readonly string mName;
    private Thread mThread;
    private AutoResetEvent mWaitHandle = new AutoResetEvent(false);
    private bool mbQuit = false;
    private readonly object mSyncLock = new object();

    public EventQueueThread(string name, OnQueue callback)
    {
        mCallback = callback;
        mName = name;
    }

    public void Dispose()
    {
        mbQuit = true;
        if (mThread != null)
        {
            mQueue.Clear();
            mWaitHandle.Set();
            mThread.Join();
            mThread = null;
        }
    }

    public void Start()
    {
        // With IsBackground false, this thread keeps the process alive until Dispose ends the
        // loop.
        mThread = new Thread(OnThread) { IsBackground = false, Priority = ThreadPriority.Normal };
        mThread.Start();
    }

    public void Enqueue(T item)
    {
        mQueue.Enqueue(item);
        mWaitHandle.Set();
    }

    public void EnqueueRange(IEnumerable<T> items)
    {
        mQueue.EnqueueRange(items);
        mWaitHandle.Set();
    }

    private void OnThread()
    {
        while (mbQuit == false)
        {
            // Several Set calls made before the wait collapse into one wake-up, so each wake
            // drains the whole queue. After Dispose wakes the worker, the callback runs once more
            // with whatever remains, possibly nothing, before the loop sees the quit flag.
            mWaitHandle.WaitOne();
            mCallback(mQueue.DequeueAll());
        }
    }
}
