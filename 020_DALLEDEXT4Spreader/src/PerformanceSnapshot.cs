using System;
using System.Diagnostics;

namespace DALLEDEX.T4Spreader
{
    /// <summary>
    /// The process's processor time and memory since the last snapshot, for the data traces of a
    /// strategy market.
    /// </summary>
    internal class PerformanceSnapshot
    {
        private TimeSpan mLastProcessorTime;
        private DateTime mLastTime;

        public PerformanceSnapshot()
        {
            using (Process p = Process.GetCurrentProcess())
                mLastProcessorTime = p.TotalProcessorTime;
            mLastTime = DateTime.UtcNow;
        }

        /// <summary>CPU share since the previous call, working set and thread count.</summary>
        public string GetCurrentPerformance()
        {
            using (Process p = Process.GetCurrentProcess())
            {
                TimeSpan cpu = p.TotalProcessorTime;
                DateTime now = DateTime.UtcNow;
                double elapsed = (now - mLastTime).TotalMilliseconds * Environment.ProcessorCount;
                double share = elapsed > 0 ? (cpu - mLastProcessorTime).TotalMilliseconds * 100.0 / elapsed : 0;
                mLastProcessorTime = cpu;
                mLastTime = now;
                return string.Format("CPU [{0:0.0}%] WorkingSet [{1} KB] Threads [{2}]", share, p.WorkingSet64 / 1024, p.Threads.Count);
            }
        }
    }

    /// <summary>The order sources of the applications, as sent in OrderSource.</summary>
    internal enum ApplicationOrderSource
    {
        SpreaderStrategy = 31
    }
}
