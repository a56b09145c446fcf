/*
 * Holds an integer counter that raises the base MetricUpdated notification when it changes, unless
 * changes are being batched. BeginUpdate and EndUpdate nest through a depth counter. While the
 * depth is above zero, Increment and SetValue change the value without notifying, and the
 * EndUpdate that closes the outermost batch raises one notification.
 */
using System.Threading;

namespace DALLEDEX.T4Grid.Performance
{
    public class CounterMetric : Metric
    {
        private int mValue = 0;
        private int mBeginUpdateCounter = 0;

        public CounterMetric(string compid, string category, string countername, int ord)
            : base(compid, category, countername, ord)
        {
        }

        public void BeginUpdate()
        {
            mBeginUpdateCounter++;
        }

        public void EndUpdate()
        {
            mBeginUpdateCounter--;

            // The clamp makes an unmatched EndUpdate reset the depth to zero and notify. For
            // example, two BeginUpdate calls followed by three EndUpdate calls notify on both the
            // second and the third.
            if (mBeginUpdateCounter <= 0)
            {
                mBeginUpdateCounter = 0;
                OnMetricUpdated();
            }
        }

        public void Increment()
        {
            Interlocked.Increment(ref mValue);
            
            if (mBeginUpdateCounter == 0)
            {
                OnMetricUpdated();
            }
        }

        public void SetValue(int val)
        {
            mValue = val;

            if (mBeginUpdateCounter == 0)
            {
                OnMetricUpdated();
            }
        }

        public int Value
        {
            get { return mValue; }
        }

        public void Reset()
        {
            // Zeroes the value without raising MetricUpdated, whatever the batch depth.
            mValue = 0;
        }

        protected override string FormattedValue
        {
            get 
            {
                int displayvalue = mValue;

                return displayvalue.ToString();
            }
        }
    }
}
