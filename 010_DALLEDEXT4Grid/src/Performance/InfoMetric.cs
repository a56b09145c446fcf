/*
 * Holds a text value that starts as null, raises MetricUpdated on every SetValue without any
 * batching, and returns the stored string unchanged as its formatted value.
 */
namespace DALLEDEX.T4Grid.Performance
{
    public class InfoMetric : Metric
    {
        private string mValue = null;

        public InfoMetric(string compid, string category, string countername, int ord)
            : base(compid, category, countername, ord)
        {
        }

        public void SetValue(string val)
        {
            mValue = val;
            OnMetricUpdated();
        }

        public string Value
        {
            get { return mValue; }
        }

        protected override string FormattedValue
        {
            get 
            { 
                return mValue; 
            }
        }
    }
}
