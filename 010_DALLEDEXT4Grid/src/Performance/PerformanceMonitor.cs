/*
 * Keeps a lock-guarded list of metrics, creates counter, timer and info metrics into it, and
 * relays their updates. Adding, removing and clearing metrics raise MonitorUpdated unless a
 * BeginUpdate/EndUpdate batch is open; in that case the final EndUpdate raises it once. Each
 * created metric is subscribed to Metric_MetricUpdated, which re-raises the change as
 * MetricUpdated with a MetricUpdatedEventArgs. RemoveMetric and ClearMetrics unsubscribe a metric
 * before dropping it. Exceptions thrown by either event's handlers are traced and swallowed, and
 * enumeration walks a copy of the list.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;

namespace DALLEDEX.T4Grid.Performance
{
    public class PerformanceMonitor : IEnumerable<Metric>
    {
        private int mBeginUpdateCounter = 0;

        public event EventHandler MonitorUpdated;
        public event EventHandler<MetricUpdatedEventArgs> MetricUpdated;

        private List<Metric> mMetrics = new List<Metric>();
        private object mSyncRoot = new object();

        #region Constructor
        public PerformanceMonitor()
        {
        }
        #endregion

        #region PerfMon Updates
        public void BeginUpdate()
        {
            mBeginUpdateCounter++;
        }

        public void EndUpdate()
        {
            mBeginUpdateCounter--;

            // Clamping to zero makes an unmatched EndUpdate still raise MonitorUpdated. Without
            // it, the depth would go negative and the zero check in OnMonitorUpdated would block
            // every later notification.
            if (mBeginUpdateCounter <= 0)
            {
                mBeginUpdateCounter = 0;
                OnMonitorUpdated();
            }
        }

        private void OnMonitorUpdated()
        {
            // The batch check lives here, so the create, remove and clear methods stay silent
            // while a batch is open. EndUpdate's call gets through because EndUpdate resets the
            // depth to zero first.
            if (MonitorUpdated != null && mBeginUpdateCounter == 0)
            {
                try
                {
                    MonitorUpdated(this, EventArgs.Empty);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("PerofmanceMonitor.OnMonitorUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }
        #endregion

        #region Create Metrics
        public CounterMetric CreateCounter(string compid, string compname, string countername, int ordinal)
        {
            // The compname argument becomes the metric's Category.
            CounterMetric ctr = new CounterMetric(compid, compname, countername, ordinal);

            lock (mSyncRoot)
            {
                mMetrics.Add(ctr);
            }

            OnMonitorUpdated();

            // The subscription is attached only after MonitorUpdated has fired, so any update the
            // metric raises inside those handlers is not relayed.
            ctr.MetricUpdated += new EventHandler(Metric_MetricUpdated);

            return ctr;
        }

        public TimerMetric CreateTimer(string compid, string compname, string countername, int ordinal, int avgcount)
        {
            TimerMetric timer = new TimerMetric(compid, compname, countername, ordinal, avgcount);

            lock (mSyncRoot)
            {
                mMetrics.Add(timer);
            }

            OnMonitorUpdated();

            timer.MetricUpdated += new EventHandler(Metric_MetricUpdated);

            return timer;
        }

        public InfoMetric CreateInfo(string compid, string compname, string countername, int ordinal)
        {
            InfoMetric info = new InfoMetric(compid, compname, countername, ordinal);

            lock (mSyncRoot)
            {
                mMetrics.Add(info);
            }

            OnMonitorUpdated();

            info.MetricUpdated += new EventHandler(Metric_MetricUpdated);

            return info;
        }
        #endregion

        #region Monitor Properties and Methods
        public int Count
        {
            get { return mMetrics.Count; }
        }

        public void ClearMetrics()
        {
            lock (mSyncRoot)
            {
                foreach (Metric m in mMetrics)
                {
                    // Unsubscribing before Clear stops the dropped metrics, which callers may
                    // still hold, from relaying updates through this monitor.
                    m.MetricUpdated -= Metric_MetricUpdated;
                }

                mMetrics.Clear();
            }

            OnMonitorUpdated();
        }

        public void RemoveMetric(Metric ctr)
        {
            lock (mSyncRoot)
            {
                // A metric that is not in the list is neither unsubscribed nor removed, but
                // MonitorUpdated below still fires.
                if (mMetrics.Contains(ctr))
                {
                    ctr.MetricUpdated -= Metric_MetricUpdated;

                    mMetrics.Remove(ctr);
                }
            }

            OnMonitorUpdated();
        }
        #endregion

        #region Metric Events
        void Metric_MetricUpdated(object sender, EventArgs e)
        {
            // A sender that is not a Metric is ignored, as is any update while nothing subscribes
            // to MetricUpdated.
            Metric m = sender as Metric;

            if (m != null && MetricUpdated != null)
            {
                try
                {
                    MetricUpdated(this, new MetricUpdatedEventArgs(m));
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("PerofmanceMonitor.Metric_Updated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }
        #endregion

        #region IEnumerator Implementation
        /// <summary>
        /// The list is copied under the lock, so enumeration walks a snapshot of the metrics.
        /// </summary>
        public IEnumerator<Metric> GetEnumerator()
        {
            Metric[] snapshot;
            lock (mSyncRoot)
            {
                snapshot = mMetrics.ToArray();
            }

            foreach (Metric m in snapshot)
            {
                yield return m;
            }
        }

        /// <summary>
        /// Repeats the generic enumerator's snapshot approach for callers that enumerate through
        /// the non-generic IEnumerable.
        /// </summary>
        System.Collections.IEnumerator IEnumerable.GetEnumerator()
        {
            Metric[] snapshot;
            lock (mSyncRoot)
            {
                snapshot = mMetrics.ToArray();
            }

            foreach (Metric m in snapshot)
            {
                yield return m;
            }
        }
        #endregion
    }
}
