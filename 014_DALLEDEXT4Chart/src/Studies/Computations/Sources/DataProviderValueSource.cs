/*
 * Exposes one field of each item in an IDataSource as a time-stamped value, so provider data can
 * feed the same computations as other value sources. Count and indexing pass through to the
 * wrapped source.
 */
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Studies.Computations.Sources
{
    /// <summary>
    /// Implements a simple computation source for data series provided by a data provider with
    /// one of the DataField included.
    /// </summary>
    internal sealed class DataProviderValueSource : IValueSource
    {
        private IDataSource mDataSource = null;
        private DataField mField = null;

        public DataProviderValueSource(IDataProvider provider, DataField field)
        {
            // Data is read only once, here, so a different Data object the provider hands out
            // later is not seen by this source.
            mDataSource = provider.Data;
            mField = field;
        }

        public DataProviderValueSource(IDataSource datasource, DataField field)
        {
            mDataSource = datasource;
            mField = field;
        }

        #region IValueSource Members

        public int Count
        {
            get
            {
                return mDataSource.Count;
            }
        }

        public ChartData.IDataPointValue this[int index]
        {
            get
            {
                IDataSourceValue item = mDataSource[index];
                double val = (double)mField.GetFieldValue(item);

                // Items that implement IAccumable keep their AccIndex in a DataPointAcc, while all
                // other items become plain DataPoints with the same time and value.
                if (item is IAccumable)
                    return new DataPointAcc(item.Time, val, ((IAccumable)item).AccIndex);
                else
                    return new DataPoint(item.Time, val);
            }
        }

        #endregion
    }
}
