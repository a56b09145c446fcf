/*
 * A single instance, reached through Timer, runs a System.Threading.Timer only while Tick has at
 * least one subscriber. Adding the first handler creates the timer and removing the last one
 * disposes it. Both steps run under SyncLock, so concurrent subscribers cannot start two timers.
 * Each tick calls the handlers on a thread-pool thread, not the UI thread, and any exception a
 * handler throws is traced instead of rethrown.
 */
using System;
using System.Threading;

namespace DALLEDEX.T4Chart.Util
{
    internal sealed class FlushTimer
    {
        private static readonly FlushTimer Instance = new FlushTimer();

        public const int TimerInterval = 100;

        private Timer mTimer = null;
        private EventHandler TickHandler;
        private object SyncLock = new object();

        private FlushTimer()
        {
        }

        public static FlushTimer Timer
        {
            get
            {
                return Instance;
            }
        }

        public event EventHandler Tick
        {
            add
            {
                lock (SyncLock)
                {
                    TickHandler += value;
                    if (TickHandler != null && mTimer == null)
                    {
                        // Due time and period are both TimerInterval, so the first Tick fires 100
                        // ms after the first subscription.
                        mTimer = new System.Threading.Timer(OnTick, null, TimerInterval, TimerInterval);
                        Tracing.InfoTrace("FlushTimer.add_Tick, FlushTimer started.");
                    }
                }
            }
            remove
            {
                lock (SyncLock)
                {
                    TickHandler -= value;
                    if (TickHandler == null)
                    {
                        if (mTimer != null)
                        {
                            mTimer.Dispose();
                            mTimer = null;
                            Tracing.InfoTrace("FlushTimer.remove_Tick, FlushTimer stopped.");
                        }
                    }
                }
            }
        }

        private void OnTick(object state)
        {
            if (TickHandler != null)
            {
                try
                {
                    TickHandler(this, EventArgs.Empty);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("FlushTimer.OnTick(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }
    }
}
