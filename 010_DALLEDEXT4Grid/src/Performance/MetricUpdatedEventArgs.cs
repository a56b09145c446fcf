/*
 * Carries the changed metric when PerformanceMonitor relays a metric update to its subscribers.
 */
using System;

namespace DALLEDEX.T4Grid.Performance
{
    public class MetricUpdatedEventArgs : EventArgs
    {
        public readonly Metric Metric;

        public MetricUpdatedEventArgs(Metric m) : base()
        {
            this.Metric = m;
        }
    }
}
