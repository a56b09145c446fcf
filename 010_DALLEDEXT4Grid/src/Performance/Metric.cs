/*
 * Base for the metrics: it fixes identity and descriptive fields at construction and lets
 * subclasses raise MetricUpdated through OnMetricUpdated. MetricData combines these fields with
 * each subclass's FormattedValue.
 */
using System;

namespace DALLEDEX.T4Grid.Performance
{
    public abstract class Metric
    {
        /// <summary>
        /// Generated per instance, so two metrics with identical descriptive fields still have
        /// distinct IDs.
        /// </summary>
        public readonly string MetricID = Guid.NewGuid().ToString();
        public readonly string ComponentID = null;
        public readonly string Category = null;
        public readonly string CounterName = null;
        public readonly int Ordinal = 0;

        public event EventHandler MetricUpdated;

        public Metric(string compid, string category, string countername, int ord)
        {
            ComponentID = compid;
            Category = category;
            CounterName = countername;
            Ordinal = ord;
        }

        protected void OnMetricUpdated()
        {
            if (MetricUpdated != null)
            {
                MetricUpdated(this, EventArgs.Empty);
            }
        }

        /// <summary>Gets the metric data. object arry consists of...
        /// 	string MetricID
        /// 	string ComponentID
        /// 	string Category
        /// 	string CounterName
        /// 	string Value
        /// 	int Ordinal
        /// </summary>
        /// <value>The metric data.</value>
        public object[] MetricData
        {
            get 
            {
                // FormattedValue is read on every access, so each call builds a new array that
                // reflects the current value.
                return new object[] { MetricID, ComponentID, Category, CounterName, FormattedValue, Ordinal }; 
            }
        }

        protected abstract string FormattedValue
        {
            get;
        }
    }
}
